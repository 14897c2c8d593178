namespace RALDERIO.LicenseServer {
	using System.ServiceProcess;

	/// <summary>
	/// Service entry point. It only hands the Service instance to the service control manager, so
	/// it will not run as a console program.
	/// </summary>
	internal static class Program {
		/// <summary>
		///  The main entry point for the application.
		/// </summary>
		private static void Main() {
			ServiceBase[] servicesToRun = new ServiceBase[]
			{
				new Service()
			};
			ServiceBase.Run(servicesToRun);
		}
	}
}
