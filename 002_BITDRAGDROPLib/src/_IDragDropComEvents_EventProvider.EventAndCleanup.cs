/*
 * Routes the explicit event's add and remove to the provider's own add and remove methods;
 * Cleanup, under a lock on the provider, unadvises each sink helper by its cookie and then
 * releases the connection point.
 */
using System.Runtime.InteropServices;
namespace BITDRAGDROPLib
{
	internal sealed partial class _IDragDropComEvents_EventProvider
	{
		event _IDragDropComEvents_DropedSourceTextEventHandler _IDragDropComEvents_Event.DropedSourceText
		{
			add { add_DropedSourceText(value); }
			remove { remove_DropedSourceText(value); }
		}

		/// <summary>Unadvises every sink left and releases the connection point.</summary>
		private void Cleanup()
		{
			System.Threading.Monitor.Enter(this);
			try
			{
				if (m_ConnectionPoint != null)
				{
					foreach (_IDragDropComEvents_SinkHelper sink in m_aEventSinkHelpers)
					{
						m_ConnectionPoint.Unadvise(sink.m_dwCookie);
					}
					Marshal.ReleaseComObject(m_ConnectionPoint);
				}
			}
			finally
			{
				// These are nulled in the finally block, so the provider is left disconnected even
				// when an Unadvise call or the release throws.
				m_ConnectionPoint = null;
				m_aEventSinkHelpers = null;
				System.Threading.Monitor.Exit(this);
			}
		}
	}
}
