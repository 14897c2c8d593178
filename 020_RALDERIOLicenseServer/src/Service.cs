/*
 * Windows service shell whose start and stop requests are passed to one ServiceCore instance
 * created along with the service; the designer-style container is released on dispose.
 */
namespace RALDERIO.LicenseServer {
	using System.ComponentModel;
	using System.ServiceProcess;

	/// <summary>
	/// Base of Windows service
	/// </summary>
	public class Service : ServiceBase {

		private readonly ServiceCore m_serviceCore = new ServiceCore();
		private IContainer components;

		public Service() {
			InitializeComponent();
		}

		protected override void OnStart(string[] args) {
			m_serviceCore.Start();
		}

		protected override void OnStop() {
			m_serviceCore.Stop();
		}

		protected override void Dispose(bool disposing) {
			if (disposing && components != null) {
				components.Dispose();
			}
			base.Dispose(disposing);
		}

		private void InitializeComponent() {
			this.components = new Container();
			this.ServiceName = "CyvoRa";
		}
	}
}
