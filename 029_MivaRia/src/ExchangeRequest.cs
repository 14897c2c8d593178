using Autodesk.Revit.DB;
using System.Collections.Generic;
using System.Linq;

namespace MivaRia
{
  /// <summary>
  /// Encapsulates a request from the add-on to the external application.
  /// </summary>
  public class ExchangeRequest
  {
    #region initialisation
    /// <summary>
    /// Only the constructors write this field; ReqId is a separate auto-property that defaults to
    /// None.
    /// </summary>
    protected RequestId m_reqId = RequestId.None;
    #endregion
    #region Getters and Setters
    public RequestId ReqId { get; set; }
    public XYZ PointValue_1 { get; set; }
    public XYZ PointValue_2 { get; set; }
    public Plane GeomPlane { get; set; }
    /// <summary>
    /// Ids of the temporary model curves currently drawn, so the next pass can delete them.
    /// </summary>
    public List<ElementId> Lines { get; set; } = new List<ElementId>();
    #endregion
    #region Constructors
    /// <summary>
    /// Create None request
    /// </summary>
    public ExchangeRequest()
    {
      m_reqId = RequestId.None;
    }
    /// <summary>
    /// Create DrawLine request
    /// </summary>
    public ExchangeRequest(RequestId id, int i, List<string> dnListe)
    {
      m_reqId = id;
      ReqId = id;
    }
    #endregion
  }
}
