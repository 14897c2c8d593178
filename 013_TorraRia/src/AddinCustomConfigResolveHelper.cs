using System;
using System.Linq;
using System.Reflection;

namespace TorraRia
{
    /// <summary>
    /// Lets the configuration system find a custom section type in the add-in's own assembly
    /// instead of next to the Revit executable.
    /// </summary>
    public sealed class AddinCustomConfigResolveHelper : IDisposable
    {
        private Assembly AddinAssemblyContainingConfigSectionDefinition { get; set; }

        /// <summary>
        /// Constructor that requires details of the Revit add-in assembly containing the definition of the appconfig custom xml section.
        /// </summary>
        /// <param name="addinAssemblyContainingConfigSectionDefinition"></param>
        public AddinCustomConfigResolveHelper(Assembly addinAssemblyContainingConfigSectionDefinition)
        {
            // The handler stays hooked for the whole lifetime of the object; dispose it to unhook.
            this.AddinAssemblyContainingConfigSectionDefinition = addinAssemblyContainingConfigSectionDefinition;

            // Hook into the AssemblyResolve event that occurs when the Configuration manager cannot find the custom config section type. This occurs because
            // it tries to load it's related assembly in the Revit executable rather than in the Revit Add-in folder.

            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(this.ConfigResolveEventHandler);
        }

        #region Finalisation

        // Use C# destructor syntax for finalization code.
        ~AddinCustomConfigResolveHelper()
        {
            // Simply call Dispose(false).
            this.Dispose(false);
        }

        #endregion // Finalisation

        #region IDisposable Members

        public void Dispose()
        {
            // Dispose of unmanaged resources.
            this.Dispose(true);

            // Suppress finalization.
            GC.SuppressFinalize(this);
        }

        #endregion // IDisposable Members

        #region private methods


        /// <summary>
        /// Implement IDisposable.
        /// </summary>
        /// <param name="isDisposing">
        /// Flag to say whether the object is
        /// disposing or finalising.
        /// </param>
        private void Dispose(bool isDisposing)
        {
            // Unregister the event handler.
            AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(this.ConfigResolveEventHandler);
        }


        /// <summary>
        /// Event handler that handles the situation where the Revit API ConfigurationManager class
        /// cannot resolve the custom configuration section class.  This occurs
        /// because the ConfigurationManager looks in Revit.exe.Config file to resolve the type name 
        /// and then tries to bind the type to the defining assembly in this same folder. This is not 
        /// at the root of the add-in domain, but in the add-in deployment folder.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="args"></param>
        /// <returns></returns>
        private Assembly ConfigResolveEventHandler(object sender, ResolveEventArgs args)
        {
            // Check to see if the required assembly has been loaded into the AppDomain.
            if (AddinAssemblyContainingConfigSectionDefinition.FullName.Contains(args.Name))
            {
                return AddinAssemblyContainingConfigSectionDefinition;
            }

            // Null lets other resolvers or the default failure proceed.
            return null;
        }

        #endregion // private methods

    }
}
