/*
 * Declares the dispatch-only event interface the dialog calls, invoking its two parameterless
 * methods by DispId 1 and 2. It also declares matching delegate types for managed handlers.
 */
namespace PUPGRADEDIALOGLib {
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
    [Guid("ECFCEE4F-9BC9-11D4-BD8B-006008C9FC22")]
    [TypeLibType(TypeLibTypeFlags.FDispatchable)]
    public interface _IUpgradeDialogEvents {
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(1)]
        void OnPUpgradeHelpMsg();
        
        [MethodImpl(MethodImplOptions.PreserveSig | MethodImplOptions.InternalCall)]
        [DispId(2)]
        void OnPSIMErrorHelpMsg();
    }
    
    /// <summary>
    /// ComVisible(false) keeps these delegates out of what COM sees; only the interface is exposed.
    /// </summary>
    [ComVisible(false)]
    public delegate void _IUpgradeDialogEvents_OnPUpgradeHelpMsgEventHandler();
    
    [ComVisible(false)]
    public delegate void _IUpgradeDialogEvents_OnPSIMErrorHelpMsgEventHandler();
}
