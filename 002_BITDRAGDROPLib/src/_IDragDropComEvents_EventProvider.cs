/*
 * Connects .NET handlers for the DropedSourceText event to a COM connection point. The first add
 * looks up the connection point, and each handler gets its own sink helper, advised for a cookie
 * and kept in a list. Removing the last handler releases the connection point, so the next add
 * looks it up again. Add and remove lock on the instance.
 */
using System;
using System.Threading;
using System.Collections;
using System.Runtime.InteropServices;
namespace BITDRAGDROPLib
{
	internal sealed partial class _IDragDropComEvents_EventProvider : _IDragDropComEvents_Event, IDisposable
	{
		private UCOMIConnectionPointContainer m_ConnectionPointContainer;
		private ArrayList m_aEventSinkHelpers;
		private UCOMIConnectionPoint m_ConnectionPoint;
		private void Init()
		{
			Guid g = typeof(_IDragDropComEvents).GUID;
			m_ConnectionPointContainer.FindConnectionPoint(ref g, out m_ConnectionPoint);
			m_aEventSinkHelpers = new ArrayList();
		}
		public void add_DropedSourceText(_IDragDropComEvents_DropedSourceTextEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint == null)
				{
					Init();
				}
				_IDragDropComEvents_SinkHelper EventSinkHelper = new _IDragDropComEvents_SinkHelper();
				int dwCookie;
				// Unadvise needs this cookie later to detach this helper.
				m_ConnectionPoint.Advise(EventSinkHelper, out dwCookie);
				EventSinkHelper.m_dwCookie = dwCookie;
				EventSinkHelper.m_DropedSourceTextDelegate = handler;
				m_aEventSinkHelpers.Add(EventSinkHelper);
			}
			finally
			{
				Monitor.Exit(this);
			}
		}
		public void remove_DropedSourceText(_IDragDropComEvents_DropedSourceTextEventHandler handler)
		{
			Monitor.Enter(this);
			try
			{
				// With no handler added, or the last one removed, there is no list and nothing to remove.
				int cnt = m_aEventSinkHelpers == null ? 0 : m_aEventSinkHelpers.Count;
				for (int i = 0; i < cnt; i++)
				{
					_IDragDropComEvents_SinkHelper EventSinkHelper = (_IDragDropComEvents_SinkHelper)m_aEventSinkHelpers[i];
					// Only the first match is removed, so a handler added twice must be removed
					// twice.
					if (EventSinkHelper.m_DropedSourceTextDelegate != null && EventSinkHelper.m_DropedSourceTextDelegate.Equals(handler) == true)
					{
						m_aEventSinkHelpers.RemoveAt(i);
						m_ConnectionPoint.Unadvise(EventSinkHelper.m_dwCookie);
						// cnt was counted before RemoveAt, so 1 means the list is now empty.
						if (cnt == 1)
						{
							Marshal.ReleaseComObject(m_ConnectionPoint);
							m_ConnectionPoint = null;
							m_aEventSinkHelpers = null;
						}
						break;
					}
				}
			}
			finally
			{
				Monitor.Exit(this);
			}
		}
		public _IDragDropComEvents_EventProvider(object container)
		{
			m_ConnectionPointContainer = (UCOMIConnectionPointContainer)container;
		}
		public void Dispose()
		{
			this.Cleanup();
			GC.SuppressFinalize(this);
		}
	}
}
