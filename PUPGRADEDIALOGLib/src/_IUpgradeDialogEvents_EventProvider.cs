/*
 * Bridges the COM connection-point events of the upgrade dialog to .NET delegates. The constructor
 * stores a connection-point container. The first add call lazily finds the connection point and
 * creates the sink-helper list. Each add advises a new sink helper that carries one delegate and
 * its cookie. Each remove unadvises the first matching helper and releases the connection point
 * once no helpers remain. Adds and removes lock on this instance, so the list and the connection
 * point change together.
 */
using System;

namespace PUPGRADEDIALOGLib
{
	internal sealed partial class _IUpgradeDialogEvents_EventProvider : _IUpgradeDialogEvents_Event, System.IDisposable
	{
		private System.Runtime.InteropServices.ComTypes.IConnectionPointContainer m_ConnectionPointContainer;
		/// <summary>
		/// Holds one sink helper per successful add; null until Init runs, and null again after the
		/// last helper is removed.
		/// </summary>
		private System.Collections.ArrayList m_aEventSinkHelpers;
		/// <summary>
		/// Null until the first add; reset to null after the last removal, so the next add runs
		/// Init again.
		/// </summary>
		private System.Runtime.InteropServices.ComTypes.IConnectionPoint m_ConnectionPoint;
		
		public _IUpgradeDialogEvents_EventProvider(object pointContainer)
		{
			// The cast throws InvalidCastException at construction if the object does not
			// implement IConnectionPointContainer.
			m_ConnectionPointContainer = (System.Runtime.InteropServices.ComTypes.IConnectionPointContainer)pointContainer;
		}
		
		public void Dispose()
		{
			Finalize();
			System.GC.SuppressFinalize(this);
		}
		
		private void Init()
		{
			System.Runtime.InteropServices.ComTypes.IConnectionPoint tmp = null;
			System.Guid tmpGuid = new System.Guid(new byte[] {79, 238, 252, 236, 201, 155, 212, 17, 189, 139, 0, 96, 8, 201, 252, 34});
			// The fixed interface id selects which connection point the container returns for
			// these events.
			m_ConnectionPointContainer.FindConnectionPoint(ref tmpGuid, out tmp);
			m_ConnectionPoint = tmp;
			m_aEventSinkHelpers = new System.Collections.ArrayList();
		}
		
		public void add_OnPUpgradeHelpMsg(_IUpgradeDialogEvents_OnPUpgradeHelpMsgEventHandler eventSink)
		{
			System.Threading.Monitor.Enter(this);
			try
			{
				if ((m_ConnectionPoint == null)) Init();
				_IUpgradeDialogEvents_SinkHelper tmpEventSinkHelper = new _IUpgradeDialogEvents_SinkHelper();
				int tmpCookie;
				// Advise runs before the list add, so a failed Advise leaves no helper behind; its
				// cookie is what Unadvise needs later.
				m_ConnectionPoint.Advise(tmpEventSinkHelper, out tmpCookie);
				tmpEventSinkHelper.m_dwCookie = tmpCookie;
				tmpEventSinkHelper.m_OnPUpgradeHelpMsgDelegate = eventSink;
				m_aEventSinkHelpers.Add(tmpEventSinkHelper);
			}
			finally
			{
				System.Threading.Monitor.Exit(this);
			}
		}
		
		public void remove_OnPUpgradeHelpMsg(_IUpgradeDialogEvents_OnPUpgradeHelpMsgEventHandler eventSink)
		{
			System.Threading.Monitor.Enter(this);
			try
			{
				if ((m_aEventSinkHelpers != null))
				{
					// cnt is read before removal, so it still counts the helper being removed.
					int cnt = m_aEventSinkHelpers.Count;
					int index = 0;
					if ((0 < cnt))
					{
						do
						{
							_IUpgradeDialogEvents_SinkHelper tmpEventSinkHelper = ((_IUpgradeDialogEvents_SinkHelper)(m_aEventSinkHelpers[index]));
							// Helpers created for the other event have a null delegate of this
							// type and are skipped.
							if (((tmpEventSinkHelper.m_OnPUpgradeHelpMsgDelegate != null) 
										&& tmpEventSinkHelper.m_OnPUpgradeHelpMsgDelegate.Equals(eventSink)))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(tmpEventSinkHelper.m_dwCookie);
								// With cnt 2, one helper remains and the connection stays open;
								// with cnt 1, the list is now empty, so the connection point is
								// released.
								if ((1 < cnt)) break;
								System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index = (index + 1);
						}
						while ((index < cnt));
					}
				}
			}
			finally
			{
				System.Threading.Monitor.Exit(this);
			}
		}
		
		public void add_OnPSIMErrorHelpMsg(_IUpgradeDialogEvents_OnPSIMErrorHelpMsgEventHandler eventSink)
		{
			System.Threading.Monitor.Enter(this);
			try
			{
				// Each add advises separately, so adding the same delegate twice creates two
				// subscriptions, and two removes are needed.
				if ((m_ConnectionPoint == null)) Init();
				_IUpgradeDialogEvents_SinkHelper tmpEventSinkHelper = new _IUpgradeDialogEvents_SinkHelper();
				int tmpCookie;
				m_ConnectionPoint.Advise(tmpEventSinkHelper, out tmpCookie);
				tmpEventSinkHelper.m_dwCookie = tmpCookie;
				tmpEventSinkHelper.m_OnPSIMErrorHelpMsgDelegate = eventSink;
				m_aEventSinkHelpers.Add(tmpEventSinkHelper);
			}
			finally
			{
				System.Threading.Monitor.Exit(this);
			}
		}
		
		public void remove_OnPSIMErrorHelpMsg(_IUpgradeDialogEvents_OnPSIMErrorHelpMsgEventHandler eventSink)
		{
			System.Threading.Monitor.Enter(this);
			try
			{
				if ((m_aEventSinkHelpers != null))
				{
					int cnt = m_aEventSinkHelpers.Count;
					int index = 0;
					if ((0 < cnt))
					{
						do
						{
							_IUpgradeDialogEvents_SinkHelper tmpEventSinkHelper = ((_IUpgradeDialogEvents_SinkHelper)(m_aEventSinkHelpers[index]));
							// Only the first helper whose error delegate equals eventSink is
							// unadvised; later duplicates stay subscribed.
							if (((tmpEventSinkHelper.m_OnPSIMErrorHelpMsgDelegate != null) 
										&& tmpEventSinkHelper.m_OnPSIMErrorHelpMsgDelegate.Equals(eventSink)))
							{
								m_aEventSinkHelpers.RemoveAt(index);
								m_ConnectionPoint.Unadvise(tmpEventSinkHelper.m_dwCookie);
								if ((1 < cnt)) break;
								System.Runtime.InteropServices.Marshal.ReleaseComObject(m_ConnectionPoint);
								m_ConnectionPoint = null;
								m_aEventSinkHelpers = null;
								break;
							}
							index = (index + 1);
						}
						while ((index < cnt));
					}
				}
			}
			finally
			{
				System.Threading.Monitor.Exit(this);
			}
		}
	}
}
