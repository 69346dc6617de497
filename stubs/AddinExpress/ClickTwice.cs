// Stand-in for Add-in Express ClickTwice deployment (AddinExpress.Deployment). Deployment through
// ClickTwice/ClickOnce is not to be had here: the updater raises its hooks and finds no update.
using System;
using System.ComponentModel;

namespace AddinExpress.Deployment
{
    public partial class ADXClickTwiceInitializeEventArgs : EventArgs { }
    public partial class ADXClickTwiceUpdaterBeforeCheckForUpdatesEventArgs : EventArgs { public bool Cancel { get; set; } }
    public partial class ADXClickTwiceBeforeInstallEventArgs : EventArgs { public bool Cancel { get; set; } }

    public partial class ADXClickTwiceModule : Component
    {
        public ADXClickTwiceModule() { }
        public ADXClickTwiceModule(IntPtr parentWindowHandle) { }
        public string ModuleName { get; set; }

        public event EventHandler<ADXClickTwiceInitializeEventArgs> OnInitialize;
        public event EventHandler<ADXClickTwiceUpdaterBeforeCheckForUpdatesEventArgs> OnUpdaterBeforeCheckForUpdates;
        // Raised before an install, which never comes here.
        public event EventHandler<ADXClickTwiceBeforeInstallEventArgs> OnBeforeInstall { add { } remove { } }

        /// <summary>Raises the hooks in order; with no deployment server here no update is found, so nothing installs.</summary>
        protected bool CheckForUpdates_UpdaterMethod(bool silent)
        {
            OnInitialize?.Invoke(this, new ADXClickTwiceInitializeEventArgs());
            var e = new ADXClickTwiceUpdaterBeforeCheckForUpdatesEventArgs();
            OnUpdaterBeforeCheckForUpdates?.Invoke(this, e);
            return false;
        }
    }
}
