using System.Text;
using System.Resources;
using System.Reflection;
namespace BancoDados
{
    /// <summary>
    /// Manages resources shared across the Installer
    /// </summary>
    internal class InstallerResource
    {
        /// <summary>
        /// Holds a ResourceManager which loads localizable text objects from the main Installer assembly
        /// </summary>
        private static ResourceManager _InstallerResourceProperties;
        /// <summary>
        /// Constructor for the class
        /// </summary>
        internal InstallerResource()
        {
        }
        /// <summary>
        /// Retrieves a property value from the Installer's resource properties.
        /// </summary>
        /// <param name="name">Name of the property</param>
        /// <returns>A string with the value</returns>
        internal static string GetInstallerProperty(string name)
        {
            string strReturn = null;
            try
            {
                // The ResourceManager is created lazily on first use and then shared by all
                // callers through the static field.
                if (_InstallerResourceProperties == null)
                {
                    Assembly executingAssembly = Assembly.GetExecutingAssembly();
                    string strResourceAssemblyName = executingAssembly.GetName().Name;
                    // Resource base name is "<assembly name>.InstallationSettings", e.g.
                    // "BancoDados.InstallationSettings" for an assembly named BancoDados.
                    string strResourceBaseName = strResourceAssemblyName + "." + InstallerConstants.ResourseFile;
                    _InstallerResourceProperties = new ResourceManager(strResourceBaseName, executingAssembly);
                }
                // Any lookup failure, such as a missing resource, is swallowed, and the caller
                // receives an empty string.
                strReturn = _InstallerResourceProperties.GetString(name);
            }
            catch { }
            // Callers never get null: a missing key and a failed lookup both come back as "".
            if (strReturn == null)
            {
                strReturn = "";
            }
            return strReturn;
        }
    }
   
    
}
