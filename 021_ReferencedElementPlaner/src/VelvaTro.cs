namespace Referenced_Element_Planer
{
    /// <summary>
    /// The resource strings under the name the forms use: the namespace VelvaTro (DalroMex's, and the one
    /// imported below) would otherwise take the plain name VelvaTro before the imported resource class.
    /// </summary>
    internal class VelvaTro : Resources.VelvaTro { }
}

// Imported by the selection handlers; it holds nothing that they use.
namespace VelvaTro.ApplicationsManager.Forms { }
