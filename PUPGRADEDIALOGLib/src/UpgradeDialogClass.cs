/*
 * Provides the creatable managed class for the dialog COM object. Constructing it makes the
 * runtime create the unmanaged object identified by the class GUID, and every member is extern
 * with InternalCall, so the runtime forwards each call to that object. It advertises
 * _IUpgradeDialogEvents as its source interface for event hookup. Only PDoModal and DoSIMError are
 * public; the string properties are explicit implementations, so callers must convert to
 * IUpgradeDialog2 or IUpgradeDialog3 to use them.
 */
namespace PUPGRADEDIALOGLib {
    using System;
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    /// <summary>
    /// No class interface is generated for this type; callers reach it only through the interfaces
    /// it implements.
    /// </summary>
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FCanCreate)]
    [Guid("ECFCEE40-9BC9-11D4-BD8B-006008C9FC22")]
    [ComSourceInterfaces("PUPGRADEDIALOGLib._IUpgradeDialogEvents\0\0")]
    [ComImport()]
    public class UpgradeDialogClass : IUpgradeDialog, UpgradeDialog, _IUpgradeDialogEvents_Event, PUPGRADEDIALOGLib.IUpgradeDialog3, PUPGRADEDIALOGLib.IUpgradeDialog2 {
        
        /// <summary>
        /// Public and virtual, so calls on a variable of the class type come here; the DispId
        /// matches the interface declarations.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743818)]
        public virtual extern int PDoModal();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        [DispId(1610743819)]
        public virtual extern void DoSIMError([In] int iSIMWrapperError, [In] int iSIMSerial);
        
        /// <summary>
        /// Explicit implementations for IUpgradeDialog3; these accessors carry no DispId of their
        /// own and are reached only through an IUpgradeDialog3 reference.
        /// </summary>
        extern string PUPGRADEDIALOGLib.IUpgradeDialog3.UserName {
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern string PUPGRADEDIALOGLib.IUpgradeDialog3.CompanyName {
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern string PUPGRADEDIALOGLib.IUpgradeDialog3.SerialNumber {
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern string PUPGRADEDIALOGLib.IUpgradeDialog3.AccessCode {
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Title and Note have setters only, matching the interfaces, so a value set here can't be
        /// read back through this class.
        /// </summary>
        extern string PUPGRADEDIALOGLib.IUpgradeDialog3.Title {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern string PUPGRADEDIALOGLib.IUpgradeDialog3.Note {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        /// <summary>
        /// Separate explicit PDoModal and DoSIMError members for each interface let calls through
        /// IUpgradeDialog3 or IUpgradeDialog2 references resolve without going through the public
        /// methods.
        /// </summary>
        [MethodImpl(MethodImplOptions.InternalCall)]
        extern int PUPGRADEDIALOGLib.IUpgradeDialog3.PDoModal();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void PUPGRADEDIALOGLib.IUpgradeDialog3.DoSIMError([In] int iSIMWrapperError, [In] int iSIMSerial);
        
        /// <summary>
        /// The IUpgradeDialog2 set repeats the same properties as the IUpgradeDialog3 set, because
        /// each explicit member belongs to one interface only.
        /// </summary>
        extern string PUPGRADEDIALOGLib.IUpgradeDialog2.UserName {
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern string PUPGRADEDIALOGLib.IUpgradeDialog2.CompanyName {
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern string PUPGRADEDIALOGLib.IUpgradeDialog2.SerialNumber {
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern string PUPGRADEDIALOGLib.IUpgradeDialog2.AccessCode {
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern string PUPGRADEDIALOGLib.IUpgradeDialog2.Title {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern string PUPGRADEDIALOGLib.IUpgradeDialog2.Note {
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        extern int PUPGRADEDIALOGLib.IUpgradeDialog2.PDoModal();
        
        [MethodImpl(MethodImplOptions.InternalCall)]
        extern void PUPGRADEDIALOGLib.IUpgradeDialog2.DoSIMError([In] int iSIMWrapperError, [In] int iSIMSerial);
        
        /// <summary>
        /// ServerName and PortNumber are implemented only as IUpgradeDialog2 members; an
        /// IUpgradeDialog3 reference reaches them by inheritance, but a variable of the class type
        /// needs a conversion first.
        /// </summary>
        extern string PUPGRADEDIALOGLib.IUpgradeDialog2.ServerName {
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
        
        extern string PUPGRADEDIALOGLib.IUpgradeDialog2.PortNumber {
            [return: MarshalAs(UnmanagedType.BStr)]
            [MethodImpl(MethodImplOptions.InternalCall)]
            get;
            [MethodImpl(MethodImplOptions.InternalCall)]
            [param: In]
            [param: MarshalAs(UnmanagedType.BStr)]
            set;
        }
    }
}
