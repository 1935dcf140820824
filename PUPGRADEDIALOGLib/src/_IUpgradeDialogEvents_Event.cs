namespace PUPGRADEDIALOGLib {
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// Event interface of the dialog; its events are served by _IUpgradeDialogEvents_EventProvider.
    /// </summary>
    [ComEventInterface(typeof(_IUpgradeDialogEvents), typeof(_IUpgradeDialogEvents_EventProvider))]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    [ComVisible(false)]
    public interface _IUpgradeDialogEvents_Event {
    }
}
