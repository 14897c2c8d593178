using System;

namespace FenroNor.Swp
{
	/// <summary>
	/// Carries the server response of a completed operation.
	/// </summary>
	internal class OperationCompletedEventArgs : EventArgs
	{
		internal OperationCompletedEventArgs(ServerResponse serverResponse)
		{
			ServerResponse = serverResponse;
		}

		internal ServerResponse ServerResponse { get; private set; }
	}

	/// <summary>
	/// Carries the error of a failed operation.
	/// </summary>
	internal class OperationFailedEventArgs : EventArgs
	{
		internal OperationFailedEventArgs(SwpException exception)
		{
			Exception = exception;
		}

		internal SwpException Exception { get; private set; }
	}
}
