/*
 * Groups one or more position numbers, each with its set of Revit element ids, into one row item
 * with a tooltip and a row type. The shown number is built from the sorted keys.
 */
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace PositionNumbers
{
  public class PosNumberDataItem
  {
    public Dictionary<string, HashSet<ElementId>> PositionNumberDict { get; } = new Dictionary<string, HashSet<ElementId>>();

    public string PositionNumber
    {
      get
      {
        // With keys "07", "01" and "03.5", sorting gives "01", "03.5", "07", so the property
        // returns "01..07". A single key is returned as is, and no keys gives an empty string.
        var pnLst = new List<string>(PositionNumberDict.Keys);
        pnLst.Sort();
        if (pnLst.Any())
        {
          if (pnLst.Count > 1)
            return pnLst[0] + ".." + pnLst[pnLst.Count - 1];
          return pnLst[0];
        }
        return string.Empty;
      }
    }
        
    public string Tooltip { get; set; } = string.Empty;

    public DataRowType RowType { get; set; }

    public PosNumberDataItem(string posNr, HashSet<ElementId> elmntIdSet)
    {
      PositionNumberDict.Add(posNr, elmntIdSet);
    }

    /// <summary>
    /// Dictionary.Add throws if posNr is already a key.
    /// </summary>
    public void AddPosNumber(string posNr, HashSet<ElementId> elmntIdSet)
    {
      PositionNumberDict.Add(posNr, elmntIdSet);
    }
  }
}
