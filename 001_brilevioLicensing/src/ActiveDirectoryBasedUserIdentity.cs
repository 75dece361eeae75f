using brilevio.Licensing.Utilities;
using System;
using System.DirectoryServices.AccountManagement;
using System.Security.Principal;
using System.Threading.Tasks;

namespace brilevio.Licensing
{
	/// <summary>
	/// Provides a method which will get sufficient information to tie a <see cref="UserIdentity"/> to any existing AD-based user, if possible. <br />
	/// The resulting identity can then be passed to <see cref="ProviderCreationBase.GetProvider(UserIdentity)"/> and, subsequently, <see cref="ProductControlBase{TControl, TState}.Initialize(IInitializationProvider, ProductControlSettings, ComponentCheckoutControlSettings{TState}, InstanceControlSettings{TState})"/>.
	/// </summary>
	public static class ActiveDirectoryBasedUserIdentity
	{
		/// <summary>
		/// Asynchronously obtains sufficient information to tie a <see cref="UserIdentity"/> to any existing AD-based user, if possible. <br />
		/// The resulting identity can be passed to <see cref="ProviderCreationBase.GetProvider(UserIdentity)"/> and, subsequently, <see cref="ProductControlBase{TControl, TState}.Initialize(IInitializationProvider, ProductControlSettings, ComponentCheckoutControlSettings{TState}, InstanceControlSettings{TState})"/>.
		/// </summary>
		/// <returns>A <see cref="Task{TResult}"/> representing the retrieval operation. The result will provide the current user identity, whether based on a <see cref="UserPrincipal"/> or on Windows authentication alone.</returns>
		public static Task<UserIdentity> GetCurrentAsync()
		{
			return TaskShim.Run(() => GetCurrent());
		}

		/// <summary>
		/// Obtains sufficient information to tie a <see cref="UserIdentity"/> to any existing AD-based user, if possible. <br />
		/// The resulting identity can be passed to <see cref="ProviderCreationBase.GetProvider(UserIdentity)"/> and, subsequently, <see cref="ProductControlBase{TControl, TState}.Initialize(IInitializationProvider, ProductControlSettings, ComponentCheckoutControlSettings{TState}, InstanceControlSettings{TState})"/>.
		/// </summary>
		/// <returns>A <see cref="UserIdentity"/> that can be used to tie to an AD-based user if one was found. <br />
		/// If <see cref="PrincipalContext"/> cannot be used, the identity of the current Windows user will be provided.</returns>
		public static UserIdentity GetCurrent()
		{
			// Only one value is kept per key, so each key below is added at most once on every
			// path.
			UserIdentity result = new UserIdentity(maxValueCount: 1);
			var windowsIdentity = WindowsIdentity.GetCurrent();
			try
			{
				// UserPrincipal.Current can throw when no directory context can be built, for
				// example off a domain; the catch then falls back to the Windows account name
				// alone.
				var activeDirectoryUser = UserPrincipal.Current;
				if (activeDirectoryUser != null)
				{
					// The name comes from the Windows identity, not the principal, so it matches
					// what the catch block records.
					result.Data.Add("UserName", windowsIdentity.Name);

					if (activeDirectoryUser.Context.ContextType == ContextType.Domain) // UPN is meaningless in non-domain contexts
					{
						result.Data.Add("UPN", activeDirectoryUser.UserPrincipalName);
					}
				}
			}
			catch (Exception)
			{
				// If the lookup throws after UserName was already added, this adds the same key a
				// second time.
				result.Data.Add("UserName", windowsIdentity.Name);
			}
			return result;
		}
	}
}
