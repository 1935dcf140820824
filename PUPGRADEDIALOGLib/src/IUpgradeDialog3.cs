/*
 * Declares a third dual COM interface of the dialog, derived from IUpgradeDialog2. It redeclares
 * with new the user, company, serial and access-code properties, the write-only Title and Note,
 * and the two dialog methods, each keeping its DispId. Its declaration order sets its own vtable
 * layout, which must match the unmanaged interface. ServerName and PortNumber are not redeclared,
 * so through this type they stay reachable only as inherited IUpgradeDialog2 members.
 */
namespace PUPGRADEDIALOGLib {
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual)]
    [Guid("9FA29595-FB0E-4A4F-BA16-DA9BD6445A81")]
    public interface IUpgradeDialog3 : IUpgradeDialog2 {
        
        /// <summary>
        /// Each redeclared member keeps the DispId of the IUpgradeDialog2 member it hides, so
        /// late-bound calls through either interface reach the same unmanaged property.
        /// </summary>
        [DispId(1610743808)]
        new string UserName {
            [DispId(1610743808)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(1610743808)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        [DispId(1610743810)]
        new string CompanyName {
            [DispId(1610743810)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(1610743810)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        [DispId(1610743812)]
        new string SerialNumber {
            [DispId(1610743812)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(1610743812)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        [DispId(1610743814)]
        new string AccessCode {
            [DispId(1610743814)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(1610743814)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Like Title in IUpgradeDialog2, this has no getter.
        /// </summary>
        [DispId(1610743816)]
        new string Title {
            [DispId(1610743816)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        [DispId(1610743817)]
        new string Note {
            [DispId(1610743817)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// The methods follow Note here just as in IUpgradeDialog2, and nothing is declared after
        /// DoSIMError.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743818)]
        new int PDoModal();
        
        [DispId(1610743819)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new void DoSIMError([In] int iSIMWrapperError, [In] int iSIMSerial);
    }
}
