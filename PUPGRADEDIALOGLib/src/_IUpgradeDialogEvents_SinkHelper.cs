/*
 * Implements the event interface as a hidden sink object. When the COM dialog calls either event
 * method, the sink invokes the matching stored delegate, and it does nothing when no delegate is
 * stored.
 */
namespace PUPGRADEDIALOGLib {
    using System.Runtime.CompilerServices;
    using System.Runtime.InteropServices;
    
    
    [ClassInterfaceAttribute(ClassInterfaceType.None)]
    [TypeLibType(TypeLibTypeFlags.FHidden)]
    public sealed class _IUpgradeDialogEvents_SinkHelper : _IUpgradeDialogEvents {
        
        public _IUpgradeDialogEvents_OnPUpgradeHelpMsgEventHandler m_OnPUpgradeHelpMsgDelegate;
        
        public _IUpgradeDialogEvents_OnPSIMErrorHelpMsgEventHandler m_OnPSIMErrorHelpMsgDelegate;
        
        /// <summary>
        /// Holds a cookie value for whoever owns the sink; the constructor sets it to 0 and this
        /// class never reads it.
        /// </summary>
        public int m_dwCookie;
        
        internal _IUpgradeDialogEvents_SinkHelper() {
            this.m_dwCookie = 0;
            this.m_OnPUpgradeHelpMsgDelegate = null;
            this.m_OnPSIMErrorHelpMsgDelegate = null;
        }
        
        public void OnPUpgradeHelpMsg() {
            if ((this.m_OnPUpgradeHelpMsgDelegate != null)) {
                this.m_OnPUpgradeHelpMsgDelegate();
            }
        }
        
        public void OnPSIMErrorHelpMsg() {
            if ((this.m_OnPSIMErrorHelpMsgDelegate != null)) {
                this.m_OnPSIMErrorHelpMsgDelegate();
            }
        }
    }
}
