/*
 * Describes a newer dual COM interface of the dialog. It exposes string properties for user,
 * company, serial number, access code, server and port, write-only Title and Note, and the two
 * base methods. In a COM-imported interface, members map to vtable slots in declaration order, so
 * the base methods are redeclared with new at the slot position the unmanaged interface uses
 * rather than simply inherited. Strings cross the boundary as BSTRs in both directions.
 */
namespace PUPGRADEDIALOGLib {
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    [ComImport()]
    [TypeLibType(TypeLibTypeFlags.FDispatchable | TypeLibTypeFlags.FDual)]
    [Guid("D2185D9B-8333-4BCA-A8F3-D11F8A832BE1")]
    public interface IUpgradeDialog2 : IUpgradeDialog {
        
        /// <summary>
        /// Getter and setter share one DispId, so late-bound callers reach both accessors with the
        /// same dispatch number, while early-bound calls use two separate vtable slots.
        /// </summary>
        [DispId(1610743808)]
        string UserName {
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
        string CompanyName {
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
        string SerialNumber {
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
        string AccessCode {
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
        /// Title has only a setter, so managed code can assign it, but any attempt to read it fails
        /// to compile.
        /// </summary>
        [DispId(1610743816)]
        string Title {
            [DispId(1610743816)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        [DispId(1610743817)]
        string Note {
            [DispId(1610743817)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Redeclared with new and the same DispId as in IUpgradeDialog so that this interface's
        /// own vtable has the method in the slot after Note; moving the declaration would make
        /// calls land on the wrong unmanaged method.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743818)]
        new int PDoModal();
        
        [DispId(1610743819)]
        [MethodImpl(MethodImplOptions.InternalCall)]
        new void DoSIMError([In] int iSIMWrapperError, [In] int iSIMSerial);
        
        /// <summary>
        /// ServerName and PortNumber follow the base methods in slot order and are the only members
        /// here that IUpgradeDialog3 does not redeclare.
        /// </summary>
        [DispId(1610809344)]
        string ServerName {
            [DispId(1610809344)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(1610809344)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        [DispId(1610809346)]
        string PortNumber {
            [DispId(1610809346)]
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [DispId(1610809346)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
    }
}
