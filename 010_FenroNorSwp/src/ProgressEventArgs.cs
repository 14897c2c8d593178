using System;

namespace FenroNor.Swp
{
	/// <summary>
	/// Used for update donwload progress.
	/// </summary>
	public class ProgressEventArgs : EventArgs
	{
		#region Constructors.
		
		/// <summary>
		/// Initializes arguments object.
		/// </summary>
		/// <param name="progInfo"></param>
		public ProgressEventArgs(ProgressInfo progInfo)
		{
			// ProgressInfo is a struct, so the arguments hold their own copy and later changes to
			// the caller's value do not show up here.
			m_progInfo = progInfo;
		}
		
		#endregion
		
		#region Properties.
		
		/// <summary>
		/// Returns information about download progress.
		/// </summary>
		public ProgressInfo ProgressInfo
		{
			get {
				return m_progInfo;
			}
		}
		
		#endregion
		
		#region Members.
		
		/// <summary>
		/// Progress info.
		/// </summary>
		private ProgressInfo m_progInfo;
		
		#endregion
	}
}
