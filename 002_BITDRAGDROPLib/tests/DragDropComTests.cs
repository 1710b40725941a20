/*
 * Tests the drag-and-drop wrapper end to end: each test opens the server's window and finds it by
 * title. It simulates drops with text data, and reads the wrapper's private provider and
 * connection point by reflection to check when a connection exists.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Reflection;
using System.Windows.Forms;
using BITDRAGDROPLib;
using Xunit;

public class DragDropComTests : IDisposable
{
	private readonly DragDropCom com = new DragDropCom();
	private readonly List<string> heard = new List<string>();
	private readonly Form window;

	public DragDropComTests()
	{
		com.RegisterDragDropWnd();
		// Last is used because each RegisterDragDropWnd call shows a new form, and the newest is
		// the one this instance opened.
		window = Application.OpenForms.Cast<Form>().Last(f => f.Text == "Drop a number to dial");
	}

	public void Dispose()
	{
		window.Close();
	}

	private void Drop(string text)
	{
		DragEventArgs drop = new DragEventArgs(new DataObject(DataFormats.Text, text), 0, 0, 0, DragDropEffects.Copy, DragDropEffects.Copy);
		// OnDragDrop is protected, so it is invoked by reflection; it raises the DragDrop event
		// that the server's window handler listens to.
		typeof(Control).GetMethod("OnDragDrop", BindingFlags.NonPublic | BindingFlags.Instance).Invoke(window, new object[] { drop });
	}

	private object Provider
	{
		get { return typeof(DragDropCom).GetField("m_Events", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(com); }
	}

	private object ConnectionPoint
	{
		get { return Provider.GetType().GetField("m_ConnectionPoint", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(Provider); }
	}

	[Fact]
	public void TextDroppedOnTheWindowReachesEveryHandler()
	{
		com.DropedSourceText += text => heard.Add("first " + text);
		com.DropedSourceText += text => heard.Add("second " + text);
		Drop("555-1234");
		Assert.Equal(new[] { "first 555-1234", "second 555-1234" }, heard);
	}

	[Fact]
	public void HandlersAreAdvisedUnadvisedAndCleanedUpThroughTheProvider()
	{
		_IDragDropComEvents_DropedSourceTextEventHandler first = text => heard.Add("first " + text);
		_IDragDropComEvents_DropedSourceTextEventHandler second = text => heard.Add("second " + text);
		com.DropedSourceText += first;
		com.DropedSourceText += second;
		com.DropedSourceText -= first;
		Drop("1001");
		com.DropedSourceText -= second;
		Assert.Null(ConnectionPoint);
		Drop("1002");
		com.DropedSourceText += first;
		Assert.NotNull(ConnectionPoint);
		Drop("1003");
		((IDisposable)Provider).Dispose();
		Assert.Null(ConnectionPoint);
		Drop("1004");
		// 1001 reaches only second, since first was removed. 1002 finds no handler after the last
		// one is removed. 1004 comes after Dispose ran the cleanup. So only two entries are heard.
		Assert.Equal(new[] { "second 1001", "first 1003" }, heard);
	}
}
