// Stand-in for bitdragdrop.dll (a native COM server, not on Mono), managed half: the connection
// point container the interop assembly's event provider talks to, and RegisterDragDropWnd,
// which opens a small drop-target window; text dropped on it goes to every advised sink.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Windows.Forms;
using BITDRAGDROPLib;

namespace BITDRAGDROP
{
	public class DragDropServer : IDragDropCom, UCOMIConnectionPointContainer
	{
		private delegate int AdviseCallback(IntPtr sink, out int cookie);
		private delegate int UnadviseCallback(int cookie);

		[DllImport("bitdragdrop")]
		private static extern IntPtr CreateConnectionPoint(AdviseCallback advise, UnadviseCallback unadvise);

		private readonly Dictionary<int, _IDragDropComEvents> m_Sinks = new Dictionary<int, _IDragDropComEvents>();
		private readonly AdviseCallback m_Advise;
		private readonly UnadviseCallback m_Unadvise;
		private int m_LastCookie;

		public DragDropServer()
		{
			m_Advise = Advise;
			m_Unadvise = Unadvise;
		}

		public void FindConnectionPoint(ref Guid riid, out UCOMIConnectionPoint ppCP)
		{
			if (riid != typeof(_IDragDropComEvents).GUID)
			{
				throw new COMException("No such connection point.", unchecked((int)0x80040200));
			}
			ppCP = (UCOMIConnectionPoint)Marshal.GetObjectForIUnknown(CreateConnectionPoint(m_Advise, m_Unadvise));
		}

		public void EnumConnectionPoints(out UCOMIEnumConnectionPoints ppEnum)
		{
			throw new NotImplementedException();
		}

		public void RegisterDragDropWnd()
		{
			Form window = new Form { Text = "Drop a number to dial", AllowDrop = true, TopMost = true, Width = 220, Height = 80 };
			window.DragEnter += (sender, e) => e.Effect = e.Data.GetDataPresent(DataFormats.Text) ? DragDropEffects.Copy : DragDropEffects.None;
			window.DragDrop += (sender, e) => Drop((string)e.Data.GetData(DataFormats.Text));
			window.Show();
		}

		private void Drop(string text)
		{
			List<_IDragDropComEvents> sinks;
			lock (m_Sinks)
			{
				sinks = new List<_IDragDropComEvents>(m_Sinks.Values);
			}
			foreach (_IDragDropComEvents sink in sinks)
			{
				sink.DropedSourceText(text);
			}
		}

		private int Advise(IntPtr sink, out int cookie)
		{
			lock (m_Sinks)
			{
				cookie = ++m_LastCookie;
				m_Sinks.Add(cookie, (_IDragDropComEvents)Marshal.GetObjectForIUnknown(sink));
			}
			return 0;
		}

		private int Unadvise(int cookie)
		{
			lock (m_Sinks)
			{
				return m_Sinks.Remove(cookie) ? 0 : unchecked((int)0x80040200);
			}
		}
	}
}
