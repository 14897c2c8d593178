/*
 * Row item that holds a system name fixed in the constructor. It also has an editable tooltip that
 * starts empty and a row type that stays at its enum default until set.
 */
using System.Runtime.CompilerServices;

namespace PositionNumbers
{
  public class SystemNameDataItem
  {
    private string _itemName;
    private string _tooltip;
    private DataRowType _rowType;

    public string ItemName => _itemName;
    public string Tooltip { get => _tooltip; set => _tooltip = value; }
    public DataRowType RowType { get => _rowType; set => _rowType = value; }

    public SystemNameDataItem(string itemName)
    {
      _itemName = itemName;
      _tooltip = string.Empty;
    }
  }
}
