using System;
using System.ComponentModel;
using System.Net;
using System.Threading;

using FenroNor.PlantToolsCommon;

namespace FenroNor.Swp
{
	/// <summary>
	/// Base class for all operations.
	/// </summary>
	internal abstract class Operation
	{
		#region Events.
		
		/// <summary>
		/// Occurs when server request has been sent to the server.
		/// IsStarted can be used to check operation start
		/// </summary>
		internal event EventHandler OperationStarted;
		
		/// <summary>
		/// Occurs when operation has been completed.
		/// </summary>
		internal event EventHandler<OperationCompletedEventArgs> OperationCompleted;
		
		/// <summary>
		/// Occurs when operation fails.
		/// </summary>
		internal event EventHandler<OperationFailedEventArgs> OperationFailed;
		
		/// <summary>
		/// Occurs when the operation has been canceled while in progress.
		/// </summary>
		internal event EventHandler OperationCanceled;
		
		#endregion
		
		#region Members.
		
		/// <summary>
		/// Protected Delegate for sending (posting) to OperationCompleted event
		/// delegate upon completion of the operation in thread-safe manner
		/// </summary>
		protected SendOrPostCallback m_onOperationCompletedDelegate;
		
		/// <summary>
		/// Protected Delegate for sending (posting) to ClientCanceled event
		/// delegate upon completion of the operation in thread-safe manner
		/// </summary>
		protected SendOrPostCallback m_onOperationCanceledDelegate;
		
		/// <summary>
		/// Object that is used to signal the clean-up waiting to finish
		/// only after both asynchronous operation has completed and we have called
		/// EndConnect()
		/// </summary>
		protected object m_asyncOpJanitor = new object();
		
		/// <summary>
		/// AsyncOperation of the current operation
		/// </summary>
		protected AsyncOperation m_asyncOp;
		
		/// <summary>
		/// Delegate for calling the SendRequest method asynchronously. It is used to
		/// in start and EndStart methods to send the download request.
		/// </summary>
		protected SendRequestDelegate m_sendRequestDelegate;
		
		/// <summary>
		/// Used when sending the start request and end group asynchronously.
		/// </summary>
		protected IAsyncResult m_asyncResult;
		
		/// <summary>
		/// Server URL.
		/// </summary>
		protected string m_serverURL;
		
		/// <summary>
		/// Is this operation canceled.
		/// </summary>
		private bool m_isCanceled;
		
		/// <summary>
		/// Has this operation started.
		/// </summary>
		private bool m_isStarted;
		
		/// <summary>
		/// Used to syncronize access to m_isCanceled.
		/// </summary>
		private readonly object m_isCanceledLocker = new object();
		
		/// <summary>
		/// Used to syncronize access to m_isStarted.
		/// </summary>
		private readonly object m_isStartedLocker = new object();
		
		/// <summary>
		/// Http request to Server. Used no Cancel.
		/// </summary>
		protected HttpWebRequest m_httpRequest;
		
		/// <summary>
		/// Locker for http request.
		/// </summary>
		protected object m_httpRequestLocker = new object();
		
		/// <summary>
		/// Required for using proxy.
		/// </summary>
		protected ConnectionSettings m_connSettings;
		
		#endregion
		
		#region Constructors.
		
		/// <summary>
		/// Creates and initialises object.
		/// </summary>
		/// <param name="serverURL">URL of the server.</param>
		/// <param name="connectionSettings">Connection settings to be used.</param>
		protected Operation(string serverURL, ConnectionSettings connectionSettings)
		{
			m_serverURL = serverURL;
			m_connSettings = connectionSettings;
			m_onOperationCompletedDelegate = new SendOrPostCallback(OnOperationCompleted);
			m_onOperationCanceledDelegate = new SendOrPostCallback(OnOperationCanceled);
		}

		#endregion
		
		#region Internal Methods.

		/// <summary>
		/// Starts operation.
		/// </summary>
		internal virtual void Start(ServerRequest serverRequest)
		{
			// The check and the set below are separate locks, not one atomic step. Two threads
			// calling Start at the same moment could both pass the check.
			if (IsStarted) {
				throw new InvalidOperationException("Operation already started");
			}
			
			// Set before the background call begins, so Cancel issued right after Start sees the
			// operation as started.
			IsStarted = true;
			// Captures the caller's synchronization context so the completion and cancel callbacks
			// can be posted back to it.
			m_asyncOp = AsyncOperationUtils.CreateOperation(new object());
			
			m_sendRequestDelegate = new SendRequestDelegate(SendRequest);
			// SendRequest runs on a thread-pool thread through the delegate's BeginInvoke. No
			// callback is passed; the result is collected later by EndInvoke in
			// OnOperationCompleted.
			m_asyncResult = m_sendRequestDelegate.BeginInvoke(serverRequest, null, null);
			
			// Raised right after the request is queued, before the server has answered.
			if (OperationStarted != null) {
				OperationStarted(this, EventArgs.Empty);
			}
		}

		/// <summary>
		/// Cancels operation.
		/// </summary>
		internal virtual void Cancel()
		{
			// Cancel does nothing unless Start has run. The flag is set before aborting, so
			// SendRequest can tell an abort from a genuine network failure.
			if (IsStarted) {
				Canceled = true;
				// Taking the same lock that guards m_httpRequest keeps the request from being
				// replaced or cleared while it is aborted.
				lock (m_httpRequestLocker) {
					try {
						if (m_httpRequest != null) {
							m_httpRequest.Abort();
						}
					}
					catch {}
				}
			}
		}

		/// <summary>
		/// Communicates with server. Done async.
		/// </summary>
		protected abstract ServerResponse SendRequest(ServerRequest serverRequest);
		
		#endregion
		
		#region Protected Properties.
		
		/// <summary>
		/// True if operation has started.
		/// </summary>
		internal bool IsStarted
		{
			get {
				lock (m_isStartedLocker) {
					return m_isStarted;
				}
			}
			private set {
				lock (m_isStartedLocker) {
					m_isStarted = value;
				}
			}
		}

		/// <summary>
		/// True if operation has been canceled.
		/// </summary>
		protected bool Canceled
		{
			get {
				lock (m_isCanceledLocker) {
					return m_isCanceled;
				}
			}
			set {
				lock (m_isCanceledLocker) {
					m_isCanceled = value;
				}
			}
		}
		
		#endregion
		
		#region Protected Methods.

		/// <summary>
		/// Called when the operation completes.
		/// </summary>
		/// <param name="operationState">Results of this operation.</param>
		protected virtual void OnOperationCompleted(object operationState)
		{
			try {
				// EndInvoke rethrows any exception raised by SendRequest. Only SwpException is
				// turned into OperationFailed; other exceptions escape this callback.
				ServerResponse response = m_sendRequestDelegate.EndInvoke(m_asyncResult);
				// The fields are cleared only after EndInvoke succeeds; on failure they keep their
				// values.
				m_sendRequestDelegate = null;
				m_asyncResult = null;
				if (OperationCompleted != null) {
					OperationCompletedEventArgs args = new OperationCompletedEventArgs(response);
					OperationCompleted(this, args);
				}
			}
			catch (SwpException ex) {
				if (OperationFailed != null) {
                    OperationFailed(this, new OperationFailedEventArgs(ex));
				}
			}
		}

		/// <summary>
		/// Called when the operation finishes.
		/// </summary>
		/// <param name="operationState">Results of this operation.</param>
		protected virtual void OnOperationCanceled(object operationState)
		{
			// The cancel path never calls EndInvoke; it only drops the references.
			m_sendRequestDelegate = null;
			m_asyncResult = null;
			if (OperationCanceled != null) {
				OperationCanceled(this, EventArgs.Empty);
			}
		}
		
		#endregion
		
		#region Delegates.
		
		internal delegate ServerResponse SendRequestDelegate(ServerRequest request);
		
		#endregion
	}
}
