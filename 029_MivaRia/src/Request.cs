using System.Threading;

namespace MivaRia
{
  public class Request
  {
    /// <summary>
    /// Take request in a thread safe way.
    /// </summary>
    public ExchangeRequest Take()
    {
      // Swaps in an empty request atomically, so each request is handed out at most once even if
      // the UI thread posts concurrently.
      return Interlocked.Exchange(ref m_request, new ExchangeRequest());
    }
    /// <summary>
    /// Make request in a thread safe way.
    /// </summary>
    public void MakeXRequest(ExchangeRequest request)
    {
      // Overwrites any request not yet taken; only the latest one survives.
      Interlocked.Exchange(ref m_request, request);
    }
    private ExchangeRequest m_request = new ExchangeRequest();
  }
}
