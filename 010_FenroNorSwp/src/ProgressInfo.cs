namespace FenroNor.Swp
{
	/// <summary>
	/// Used to return progress info.
	/// </summary>
	public struct ProgressInfo
	{
		#region Members.
		
		/// <summary>
		/// Size of the file downloaded so far.
		/// </summary>
		public long DownloadedSize;
		
		/// <summary>
		/// Total size of the file to download. Max is long.MaxValue = 9223372036854775807 bytes
		/// </summary>
		public long TotalSize;
		
		#endregion
		
		#region Constructors.
		
		/// <summary>
		/// Creates and initializes object.
		/// </summary>
		/// <param name="totalSize"></param>
		/// <param name="downloadedSize"></param>
		public ProgressInfo(long totalSize, long downloadedSize)
		{
			// No check ties the two sizes: downloaded may exceed total, and either may be
			// negative.
			TotalSize = totalSize;
			DownloadedSize = downloadedSize;
		}
		
		#endregion
	}
}
