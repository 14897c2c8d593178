namespace SplitMEPElements.Resources
{
    /// <summary>
    ///   Ein stark typisierte Ressourcenklasse zum Suchen von lokalisierten Zeichenfolgen usw.
    /// </summary>
    // Diese Klasse wurde von der StronglyTypedResourceBuilder automatisch generiert.
    // -Klasse über ein Tool wie ResGen oder Visual Studio automatisch generiert.
    // Um einen Member hinzuzufügen oder zu entfernen, bearbeiten Sie die .ResX-Datei und führen dann ResGen
    // mit der /str-Option erneut aus, oder Sie erstellen Ihr VS-Projekt neu.
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "16.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class VelvaTro
    {

        private static global::System.Resources.ResourceManager resourceMan;

        private static global::System.Globalization.CultureInfo resourceCulture;

        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal VelvaTro()
        {
        }

        /// <summary>
        ///   Gibt die zwischengespeicherte von ResourceManager verwendete ResourceManager-Instanz zurück.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager
        {
            get
            {
                if (object.ReferenceEquals(resourceMan, null))
                {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("SplitMEPElements.Resources.VelvaTro", typeof(VelvaTro).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }

        /// <summary>
        ///   Setzt die aktuelle Threadkultur auf alle Ressourcenzuordnungen, die von dieser stark typisierten
        ///   Ressourcenklasse ausgeführt werden.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture
        {
            get
            {
                return resourceCulture;
            }
            set
            {
                resourceCulture = value;
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge, die Active ähnelt.
        /// </summary>
        internal static string Active
        {
            get
            {
                return ResourceManager.GetString("Active", resourceCulture);
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge, die Channel Excess Length ähnelt.
        /// </summary>
        internal static string ChannelExcessLength
        {
            get
            {
                return ResourceManager.GetString("ChannelExcessLength", resourceCulture);
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge, die DivideElements ähnelt.
        /// </summary>
        internal static string DivideElements
        {
            get
            {
                return ResourceManager.GetString("DivideElements", resourceCulture);
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge, die Electric channel ähnelt.
        /// </summary>
        internal static string ElectricChannel
        {
            get
            {
                return ResourceManager.GetString("ElectricChannel", resourceCulture);
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge, die From starting point ähnelt.
        /// </summary>
        internal static string FromStartingPoint
        {
            get
            {
                return ResourceManager.GetString("FromStartingPoint", resourceCulture);
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge, die Minimum Length ähnelt.
        /// </summary>
        internal static string MinimumLength
        {
            get
            {
                return ResourceManager.GetString("MinimumLength", resourceCulture);
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge, die Pipe Excess Length ähnelt.
        /// </summary>
        internal static string PipeExcessLength
        {
            get
            {
                return ResourceManager.GetString("PipeExcessLength", resourceCulture);
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge, die Pipe systems ähnelt.
        /// </summary>
        internal static string PipeSystems
        {
            get
            {
                return ResourceManager.GetString("PipeSystems", resourceCulture);
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge für den Namen des Request-Handlers.
        /// </summary>
        internal static string RequestHandlerName
        {
            get
            {
                return ResourceManager.GetString("RequestHandlerName", resourceCulture);
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge, die MEP Helpers ähnelt.
        /// </summary>
        internal static string RibbonTabName
        {
            get
            {
                return ResourceManager.GetString("RibbonTabName", resourceCulture);
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge, die Split elements ähnelt.
        /// </summary>
        internal static string SplitChannels
        {
            get
            {
                return ResourceManager.GetString("SplitChannels", resourceCulture);
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge, die Ventilation duct ähnelt.
        /// </summary>
        internal static string VentilationDuct
        {
            get
            {
                return ResourceManager.GetString("VentilationDuct", resourceCulture);
            }
        }

        /// <summary>
        ///   Sucht nach einer lokalisierten Zeichenfolge, die Split elements ähnelt.
        /// </summary>
        internal static string WindowTitle
        {
            get
            {
                return ResourceManager.GetString("WindowTitle", resourceCulture);
            }
        }
    }
}
