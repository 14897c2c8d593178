using System.ComponentModel;
using System.Threading;
using System.Windows.Forms;
using log4net;

namespace FenroNor.PlantToolsCommon
{
	/// <summary>
	/// Provides access to services implemented in AsyncOperationUtils class.
	/// </summary>
	public static class AsyncOperationUtils
	{
		#region Fields

		/// <summary>
		/// Gets affiliated logger.
		/// </summary>
		private static readonly ILog Log = LogManager.GetLogger(typeof(AsyncOperationUtils));

		#endregion

		#region Public methods

		/// <summary>
		/// Returns an AsyncOperation for tracking the duration of a particular task.
		/// </summary>
		/// <param name="userSuppliedState">User supplied state.</param>
		/// <returns>Operation for tracking the duration of a particular task.</returns>
		public static AsyncOperation CreateOperation(object userSuppliedState)
		{
			// AsyncOperationManager takes the current SynchronizationContext; creating a Form
			// installs a Windows Forms context on this thread when there is none.
			Form form = null;
			try
			{
				if (SynchronizationContext.Current == null)
				{
					Log.Warn("[CreateOperation] - current synch context is null");
					form = new Form();
				}
				return AsyncOperationManager.CreateOperation(userSuppliedState);
			}
			finally
			{
				// The context installed by the Form stays on the thread after the Form is
				// disposed.
				if (form != null) form.Dispose();
			}
		}

		#endregion
	}
}
