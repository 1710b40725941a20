using System;
using System.Runtime.InteropServices;
namespace BITDRAGDROPLib
{
	/// <summary>The event interface the server calls on each advised sink.</summary>
	[Guid("8FB7037F-4856-11D4-81EC-0050BAD312BD"), InterfaceType(ComInterfaceType.InterfaceIsIDispatch)]
	public interface _IDragDropComEvents
	{
		[DispId(1)]
		void DropedSourceText(string SourceText);
	}

	public delegate void _IDragDropComEvents_DropedSourceTextEventHandler(string SourceText);

	[ComEventInterface(typeof(_IDragDropComEvents), typeof(_IDragDropComEvents_EventProvider))]
	public interface _IDragDropComEvents_Event
	{
		event _IDragDropComEvents_DropedSourceTextEventHandler DropedSourceText;
	}

	/// <summary>The sink advised for one handler; it hands each call on to that handler.</summary>
	[ClassInterface(ClassInterfaceType.None)]
	public sealed class _IDragDropComEvents_SinkHelper : _IDragDropComEvents
	{
		public _IDragDropComEvents_DropedSourceTextEventHandler m_DropedSourceTextDelegate;
		public int m_dwCookie;

		internal _IDragDropComEvents_SinkHelper()
		{
		}

		public void DropedSourceText(string SourceText)
		{
			if (m_DropedSourceTextDelegate != null)
			{
				m_DropedSourceTextDelegate(SourceText);
			}
		}
	}
}
