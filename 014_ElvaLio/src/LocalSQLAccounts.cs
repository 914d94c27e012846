/*
 * Carries an account choice from another process: a remote call to userPickAccount raises the
 * static accountSelected event for local handlers.
 */
using System;

namespace ElvaLio
{
	public interface LocalSQLAccountsInterface
	{
		void userPickAccount(string account);
	}

	public class LocalSQLAccountsRemotable:MarshalByRefObject, LocalSQLAccountsInterface
	{
		public delegate void AccountsSelectedDelegate(string account);
		/// <summary>
		/// Static, so every instance made for remote calls reaches the same subscribers.
		/// </summary>
		public static event AccountsSelectedDelegate accountSelected;

		public LocalSQLAccountsRemotable()
		{
		}

		public void userPickAccount(string account)
		{
			accountSelected(account);
		}
	}
}
