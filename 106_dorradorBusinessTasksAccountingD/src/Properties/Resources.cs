using System.Resources;

namespace dorrador.BusinessTasks.Accounting.DatevOnline.Properties
{
    // The project's resources (Resources.resx): the default client id and secret of the DATEV app.
    internal class Resources
    {
        static ResourceManager moResourceManager;

        internal static ResourceManager ResourceManager
        {
            get { return moResourceManager ?? (moResourceManager = new ResourceManager("dorrador.BusinessTasks.Accounting.DatevOnline.Properties.Resources", typeof(Resources).Assembly)); }
        }
    }
}
