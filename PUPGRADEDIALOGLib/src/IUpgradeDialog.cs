/*
 * Declares the base dual COM interface of the dialog component; the runtime forwards its two
 * methods to the unmanaged object through vtable slots in the order declared here.
 */
namespace PUPGRADEDIALOGLib {
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual)]
    [Guid("ECFCEE3F-9BC9-11D4-BD8B-006008C9FC22")]
    public interface IUpgradeDialog {
        
        [DispId(1610743818)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        int PDoModal();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743819)]
        void DoSIMError([In] int iSIMWrapperError, [In] int iSIMSerial);
    }
}
