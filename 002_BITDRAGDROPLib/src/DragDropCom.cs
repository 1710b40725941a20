using System;
using System.Runtime.InteropServices;
namespace BITDRAGDROPLib
{
	[Guid("8FB7037E-4856-11D4-81EC-0050BAD312BD")]
	public interface IDragDropCom
	{
		/// <summary>Opens the server's drop-target window.</summary>
		void RegisterDragDropWnd();
	}

	/// <summary>
	/// The drag-and-drop COM server's class. There is no COM activation here, so the server is
	/// created from its registered class name; its events come through the event provider.
	/// </summary>
	public class DragDropCom : IDragDropCom
	{
		private const string ServerClass = "BITDRAGDROP.DragDropServer, bitdragdrop";
		private readonly IDragDropCom m_Server;
		private readonly _IDragDropComEvents_EventProvider m_Events;

		public DragDropCom()
		{
			m_Server = (IDragDropCom)Activator.CreateInstance(Type.GetType(ServerClass, true));
			m_Events = new _IDragDropComEvents_EventProvider(m_Server);
		}

		public void RegisterDragDropWnd()
		{
			m_Server.RegisterDragDropWnd();
		}

		public event _IDragDropComEvents_DropedSourceTextEventHandler DropedSourceText
		{
			add { ((_IDragDropComEvents_Event)m_Events).DropedSourceText += value; }
			remove { ((_IDragDropComEvents_Event)m_Events).DropedSourceText -= value; }
		}
	}
}
