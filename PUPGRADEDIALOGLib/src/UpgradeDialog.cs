namespace PUPGRADEDIALOGLib {
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// Coclass interface of the dialog: its default interface is IUpgradeDialog, and it carries the
    /// events interface.
    /// </summary>
    [ComImport()]
    [Guid("ECFCEE3F-9BC9-11D4-BD8B-006008C9FC22")]
    [CoClass(typeof(UpgradeDialogClass))]
    public interface UpgradeDialog : IUpgradeDialog, _IUpgradeDialogEvents_Event {
    }
}
