/*
 * Defines three enums with no logic: a state for data rows, an identifier for each dialog control,
 * and the kinds of request that can be raised.
 */
namespace PositionNumbers {
#region Enums

  public enum DataRowType {
    /// <summary>
    /// Members count up from zero, so Multiple is 1, Updated 2, Removed 3 and Default 4.
    /// </summary>
    Unchanged = 0,
    Multiple,
    Updated,
    Removed,
    Default,
  }

  public enum PosNumberDlgControls {
    /// <summary>
    /// Implicit numbering runs from 0 to 10, ending at DataGrid_posNumbers.
    /// </summary>
    Button_createPosNumbers = 0,
    Button_changePosNumbers,
    Button_deletePosNumbers,
    Button_selectPosNumbers,
    Button_changePlant,
    Button_deletePlant,
    Button_selectPlant,
    Button_close,
    Button_posNrUpdate,
    ComboBox_selectPlant,
    DataGrid_posNumbers
  }

  public enum RequestId {
    /// <summary>
    /// None is 0, the default value of any uninitialized RequestId.
    /// </summary>
    None = 0,
    HighlightPosNrElements,
    GetDataValues,
    SetDataValues,
    CloseTooltipForm,
    CreateTooltipForm,
    ChangePosNumber,
    DeletePosNumbers,
    AutoSetPosNumber,
    ManuSetPosNumber,
    CreatePlantParameter,
    ChangePlantName,
    RefreshDialog,
    PlantSetName,
    HighlitePlantElements,
    DeletePlantParameterValues,
    CheckIntegrity,
    SelectStartElement,
    HighlightIndexedPosNrElement,
    InitializeSetAutomaticPosNr,
    InitializeSetManualPosNr,
    EnableAutoUpdate,
    DisableAutoUpdate
  }

#endregion
}
