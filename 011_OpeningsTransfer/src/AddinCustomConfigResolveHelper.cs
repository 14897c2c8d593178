using System;
using System.Reflection;
using System.Security.Cryptography;

namespace OpeningsTransfer
{
/*
    Helper class to resolve assemblies and config files for
    custom config section declarations. It is critical that there
    are NO references to Revit classes here - otherwise the assembly
    loader will throw an exception.
    Consider an Add-In called "Add-In1" that defines custom configuration
    section named "MyCustomConfiguration" being used by a Revit Add-In
    called "Revit Addin". "Revit Addin" here, which happens to be our
    implementation of a user application framework, loads "Add-In1".
    Attempting to use config."MyCustomConfiguration" in your Revit
    Add-In when setup like this (where config section declaration
    and usage lives ONLY within Add-In1) will cause an exception like that below:
    [System.Configuration.ConfigurationErrorsException] =
    {"Could not load file or assembly 'Add-In1' or one of its dependencies.
    The system cannot find the file specified. (C:\\Program Files\\Autodesk\\Revit
    Architecture 2012\\Program\\Revit.exe.Config line 5)"}
    Ideally, the above should work fine so long as you are consistent with
    your config section declaration and usage style. However, if config section
    usage lives in consuming/host assembly (i.e. Revit Addin) while its declaration
    still resides in secondary Add-In, then the above exceptions make sense.
    Possible resolution - move config declarations into consuming assembly rather
    than into a third assembly where declaration of custom config sections and usage
    are actually in very different assemblies.
*/
    /*
   A helper class to subscribe and unsubscribe to AssemblyResolve event.
   Since Revit also loads pointed addin implementation assemblies via config files
   as well, the default resolve handler has no trouble loading either assembly
   AddinCustomConfig or AddinImplementation
*/
    public sealed class AddinCustomConfigResolveHelper : IDisposable
    {
        /// <summary>
        /// Subscribes at once to AssemblyResolve in the current domain; the handler stays attached
        /// until Dispose or finalization.
        /// </summary>
        public AddinCustomConfigResolveHelper(Assembly addinAssemblyContainingConfigSectionDefinition)
        {
            this.AddinAssemblyContainingConfigSectionDefinition = addinAssemblyContainingConfigSectionDefinition;
            AppDomain.CurrentDomain.AssemblyResolve += new ResolveEventHandler(ConfigResolveEventHandler);
        }

        ~AddinCustomConfigResolveHelper()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool isDisposing)
        {
            // Removing a fresh delegate works because delegate equality compares the target and
            // method, so it matches the one added in the constructor.
            AppDomain.CurrentDomain.AssemblyResolve -= new ResolveEventHandler(ConfigResolveEventHandler);
        }

        private Assembly AddinAssemblyContainingConfigSectionDefinition { get; set; }
        private Assembly ConfigResolveEventHandler(object sender, ResolveEventArgs args)
        {
            // Matches when the requested name is a substring of the full name, so a short simple
            // name such as "Add-In1" resolves as well as the full display name.
            if (AddinAssemblyContainingConfigSectionDefinition.FullName.Contains(args.Name))
                return AddinAssemblyContainingConfigSectionDefinition;
            // Returning null lets other handlers or the default loader try.
            return null;
        }
    }
}
