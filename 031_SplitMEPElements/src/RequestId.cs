/*
 * Names the kinds of request; None, listed first, is the default value 0.
 */
namespace SplitMEPElements
{
    public enum RequestId
    {
        None,
        LuftKanalSlaenge,
        SplitElements,
        GetDataValues,
        SetDataValues,
        MakeLeft,
        TurnOut,
        TurnIn,
        Rotate
    }
}
