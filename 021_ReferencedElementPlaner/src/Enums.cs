namespace Referenced_Element_Planer
{
    /// <summary>
    /// What the next pick of SelectElementsHandler is for, as the planer form asks for it.
    /// </summary>
    public enum PickObjectType { None, Reference, OneDependent, ManyDependents, OneTarget, ManyTargets, TargetsAutomatically }

    /// <summary>
    /// Whether a filter tab of the planer form shows its warning or its filter list.
    /// </summary>
    public enum TabPageState { Warning, Ready }

    /// <summary>
    /// Where the element of a SpecialCheckBox lies: in the project itself or in a link.
    /// </summary>
    public enum SCBElementType { PROJECT, LINK }
}

