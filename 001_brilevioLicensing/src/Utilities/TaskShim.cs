using System;
using System.Threading.Tasks;

namespace brilevio.Licensing.Utilities
{
	/// <summary>
	/// Shim methods wrapping Task.Run and Task.FromResult.
	/// </summary>
	static class TaskShim
	{
		/// <summary>
		/// Calls Task.Run with the given function.
		/// </summary>
		internal static Task<T> Run<T>(Func<T> function)
		{
			return Task.Run(function);
		}

		/// <summary>
		/// Calls Task.FromResult with the given result.
		/// </summary>
		internal static Task<TResult> FromResult<TResult>(TResult result)
		{
			return Task.FromResult(result);
		}

	}
}
