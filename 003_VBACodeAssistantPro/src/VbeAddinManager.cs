/*
 * Keeps one shared manager, which is returned only once some caller has supplied a VBE object.
 * Dispose calls clearEvent at most once until GetInstance is called again.
 */
using System;
using System.Collections.Generic;
using Microsoft.Office.Core;
using Microsoft.Vbe.Interop;
using System.Windows.Forms;

internal sealed partial class VbeAddinManager : IDisposable
{
	private static List<ControlClickHandler> DisposeListCommandBarControls = new List<ControlClickHandler>();

	public event _CommandBarButtonEvents_ClickEventHandler SuperClickEvent;

	private static VBE VBE = null;

	private static volatile VbeAddinManager instance = new VbeAddinManager();

	private static bool Disposed;

	public static VbeAddinManager GetInstance(VBE VBE = null)
	{
		// Every call resets Disposed, so the shared instance can be disposed again after it is
		// fetched.
		Disposed = false;
		// The first non-null VBE is kept, and later arguments are ignored.
		if (VbeAddinManager.VBE == null && VBE != null)
		{
			VbeAddinManager.VBE = VBE;
		}
		if (VbeAddinManager.VBE == null)
		{
			return null;
		}
		return instance;
	}

	public void Dispose()
	{
		Dispose(true);
		GC.SuppressFinalize(this);
	}

	private void Dispose(bool disposing)
	{
		// Disposed is static and is shared by every caller of the single instance.
		if (!Disposed && disposing)
		{
			clearEvent();
		}
		Disposed = true;
	}
}
