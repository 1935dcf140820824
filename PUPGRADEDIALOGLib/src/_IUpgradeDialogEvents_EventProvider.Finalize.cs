using System;

namespace PUPGRADEDIALOGLib
{
	internal sealed partial class _IUpgradeDialogEvents_EventProvider
	{
		/// <summary>
		/// Unadvises every sink helper by its cookie and releases the connection point.
		/// </summary>
		public void Finalize()
		{
			System.Threading.Monitor.Enter(this);
			try
			{
				if ((m_ConnectionPoint != null))
				{
					foreach (_IUpgradeDialogEvents_SinkHelper tmpEventSinkHelper in m_aEventSinkHelpers)
					{
						m_ConnectionPoint.Unadvise(tmpEventSinkHelper.m_dwCookie);
					}
					System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
					m_ConnectionPoint = null;
					m_aEventSinkHelpers = null;
				}
			}
			finally
			{
				System.Threading.Monitor.Exit(this);
			}
		}
	}
}
