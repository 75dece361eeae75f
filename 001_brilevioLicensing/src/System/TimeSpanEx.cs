/*
 * Supplies Max and Min for TimeSpan; when the spans are equal, both return the first argument.
 */
using System;

namespace System
{
	internal static class TimeSpanEx
	{
		public static TimeSpan Max(TimeSpan span1, TimeSpan span2)
		{
			return span1.CompareTo(span2) >= 0 ? span1 : span2;
		}

		public static TimeSpan Min(TimeSpan span1, TimeSpan span2)
		{
			return span1.CompareTo(span2) <= 0 ? span1 : span2;
		}
	}
}
