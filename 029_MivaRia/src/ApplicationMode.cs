namespace MivaRia
{
    /// <summary>
    /// The value of the setting openingCommonType: one opening per channel (Standard) or one
    /// common opening for the channels together (Magic).
    /// </summary>
    public enum ApplicationMode
    {
        Standard = 0,
        Magic = 1
    }
}
