// Stand-in for Add-in Express (AddinExpress.MSO): the add-in module base classes the host loads,
// ribbon buttons with captions and OnClick, and the add-in's COM automation object. The host
// (stubs/ExcelHost) plays Office: it constructs the modules, calls OnConnection with its
// application object, then OnStartupComplete, and at the end OnBeginShutdown and OnDisconnection.
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace AddinExpress.MSO
{
    public partial class ADXErrorEventArgs : EventArgs
    {
        public ADXErrorEventArgs(Exception error) { ADXError = error; }
        public Exception ADXError { get; }
        public bool Handled { get; set; }
    }

    /// <summary>What every module loaded by the host shares: its host application and its life events.</summary>
    public abstract partial class ADXModuleBase : Component
    {
        public object HostApplication { get; private set; }

        public event EventHandler AddinInitialize, AddinStartupComplete, AddinBeginShutdown, AddinFinalize;
        public event EventHandler<ADXErrorEventArgs> OnError;

        public virtual void OnConnection(object application)
        {
            HostApplication = application;
            AddinInitialize?.Invoke(this, EventArgs.Empty);
        }
        public void OnStartupComplete() => AddinStartupComplete?.Invoke(this, EventArgs.Empty);
        public void OnBeginShutdown() => AddinBeginShutdown?.Invoke(this, EventArgs.Empty);
        public virtual void OnDisconnection()
        {
            AddinFinalize?.Invoke(this, EventArgs.Empty);
            HostApplication = null;
        }

        /// <summary>Runs add-in code for the host; an exception goes to OnError, or back to the host when nobody handles it.</summary>
        public void Run(Action action)
        {
            try { action(); }
            catch (Exception ex) when (!ReportError(ex)) { throw; }
        }

        /// <summary>Hands an error in the add-in's code to its OnError; true when the add-in handled it.</summary>
        public bool ReportError(Exception error)
        {
            var e = new ADXErrorEventArgs(error);
            OnError?.Invoke(this, e);
            return e.Handled;
        }
    }

    public partial class ADXAddinModule : ADXModuleBase
    {
        public static ADXAddinModule CurrentInstance { get; private set; }

        public ADXAddinModule() { if (CurrentInstance == null) CurrentInstance = this; }

        public List<ADXRibbonButton> RibbonButtons { get; } = new List<ADXRibbonButton>();

        /// <summary>The object other add-ins reach through the COM add-in's Object property.</summary>
        public object AddinAutomationObject { get; set; }

        public override void OnDisconnection()
        {
            base.OnDisconnection();
            if (CurrentInstance == this) CurrentInstance = null;
        }
    }

    public partial class ADXRibbonButton : Component
    {
        readonly ADXAddinModule _module;
        public ADXRibbonButton(ADXAddinModule module, string caption)
        {
            _module = module; Caption = caption; module.RibbonButtons.Add(this);
        }
        public string Caption { get; set; }
        public event EventHandler OnClick;
        public void Click() { _module.Run(() => OnClick?.Invoke(this, EventArgs.Empty)); }
    }

    /// <summary>An Excel automation add-in: its public functions are worksheet functions (UDFs).</summary>
    public partial class ADXExcelAddinModule : ADXModuleBase
    {
        // COM registration is the installer's part on Windows; here the host loads the modules from the add-in's assembly.
        public static void ADXExcelAddinRegister(Type t) { }
        public static void ADXExcelAddinUnregister(Type t) { }
    }

    /// <summary>ClickOnce deployment, which is not to be had here: the module only carries its name.</summary>
    public partial class ADXClickOnceModule : Component
    {
        public string ModuleName { get; set; }
    }
}
