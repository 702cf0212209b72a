/*
 * Subscribes to the VBE object model's VBA project events through a COM connection point, and
 * keeps that subscription in a lazily created singleton. GetInstance stores the VBE on its first
 * call. The private constructor then calls AfterVBEInitialized, which advises a
 * VBProjectsEventsSink and attaches the three project handlers. Dispose detaches the handlers and
 * unadvises with the saved cookie. The nested ExcelState class holds static Excel-related state
 * shared by other code.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.InteropServices.ComTypes;
using Microsoft.Vbe.Interop;
using VBACodeAssistantPro;

/// <summary>
/// Library class that hooks in to VBE.Events
/// </summary>
internal sealed partial class VbeProjectWatcher
{
	private VBProjectsEventsSink projectsEventsSink_private;

	/// <summary>
	/// Connection point found on the VBProjects collection, kept so Dispose can unadvise.
	/// </summary>
	private IConnectionPoint connectionPointOnProjectEventsSink_private;

	/// <summary>
	/// Cookie returned by Advise; Unadvise needs it to end this subscription.
	/// </summary>
	private int cookieOnProject_private;

	private bool isDisposed_private;

	private VbeProjectWatcher()
	{
		// The hookup runs only if GetInstance stored a VBE before constructing; otherwise the
		// instance has no subscription.
		if (_VbeInstance != null)
		{
			this.AfterVBEInitialized();
		}
	}

	/// <summary>
	/// Store the VBE instance, captured in the GetInstance method
	/// </summary>
	private static Microsoft.Vbe.Interop.VBE _VbeInstance = null;

	/// <summary>
	/// Singleton instance of VbeProjectWatcher
	/// </summary>
	private static VbeProjectWatcher m_instance = null;

	private static object m_lock = new object();

	public static VbeProjectWatcher GetInstance(Microsoft.Vbe.Interop.VBE Vbe)
	{
		// The VBE argument is read only while no instance exists, so it must be given on the first
		// call and is ignored afterwards. The method throws NullReferenceException whenever no VBE
		// has been stored.
		if (m_instance == null)
		{
			lock (VbeProjectWatcher.m_lock)
			{
				if (Vbe != null)
				{
					VbeProjectWatcher._VbeInstance = Vbe;
				}
				// Checked again inside the lock, so two threads that both pass the outer check
				// create only one instance.
				if (VbeProjectWatcher.m_instance == null)
				{
					VbeProjectWatcher.m_instance = new VbeProjectWatcher();
				}
			}
		}
		if (VbeProjectWatcher._VbeInstance == null)
		{
			throw new NullReferenceException();
		}
		return VbeProjectWatcher.m_instance;
	}

	public void Dispose()
	{
		this.Dispose(true);
		System.GC.SuppressFinalize(this);
	}

	private void Dispose(bool disposing)
	{
		// The flag makes teardown run once, so later calls do nothing. Handlers are detached
		// before Unadvise, and each step is skipped when its object was never set.
		if (!this.isDisposed_private)
		{
			if (this.projectsEventsSink_private != null)
			{
				this.projectsEventsSink_private.ProjectActivated -= new EventHandler<DispatcherEventArgs<VBProject>>(this.OnProjectActivated);
				this.projectsEventsSink_private.ProjectRemoved -= new EventHandler<DispatcherEventArgs<VBProject>>(this.ForwardToThunk_ProjectRemoved);
				this.projectsEventsSink_private.ProjectAdded -= new EventHandler<DispatcherEventArgs<VBProject>>(this.OnProjectAdded);
			}
			if (this.connectionPointOnProjectEventsSink_private != null)
			{
				this.connectionPointOnProjectEventsSink_private.Unadvise(this.cookieOnProject_private);
			}
		}
		this.isDisposed_private = true;
	}

	private void AfterVBEInitialized()
	{
		//See: http://msdn.microsoft.com/en-us/library/aa531523(VS.80).aspx#implementingconnectionpoints_implementingconnectionpoints
		this.projectsEventsSink_private = new VBProjectsEventsSink();
		// VBProjects is cast to IConnectionPointContainer and asked for the connection point of
		// _dispVBProjectsEvents, whose GUID comes from the interop type. Advise then registers the
		// sink and returns the cookie, and the handlers are attached only after that.
		IConnectionPointContainer icpContainer = (IConnectionPointContainer)_VbeInstance.VBProjects;
		Guid IIDProjectsEvents = typeof(_dispVBProjectsEvents).GUID;
		icpContainer.FindConnectionPoint(ref IIDProjectsEvents, out connectionPointOnProjectEventsSink_private);
		connectionPointOnProjectEventsSink_private.Advise(this.projectsEventsSink_private, out cookieOnProject_private);
		this.projectsEventsSink_private.ProjectActivated += new EventHandler<DispatcherEventArgs<VBProject>>(this.OnProjectActivated);
		this.projectsEventsSink_private.ProjectRemoved += new EventHandler<DispatcherEventArgs<VBProject>>(this.ForwardToThunk_ProjectRemoved);
		this.projectsEventsSink_private.ProjectAdded += new EventHandler<DispatcherEventArgs<VBProject>>(this.OnProjectAdded);
	}

	#region Handlers for events in VBProjectsEventsSink - stubs

	private void OnProjectActivated(object sender, DispatcherEventArgs<VBProject> e)
	{
	}

	private void OnProjectAdded(object sender, DispatcherEventArgs<VBProject> e)
	{
	}

	private void ForwardToThunk_ProjectRemoved(object sender, DispatcherEventArgs<VBProject> e)
	{
	}
	#endregion
	internal sealed partial class ExcelState
	{
		/// <summary>
		/// legacyItems starts null, while inputItems starts as an empty list. Both are static, so
		/// every ExcelState shares them.
		/// </summary>
		internal static ArrayList legacyItems;

		internal static Microsoft.Office.Interop.Excel.Application excelApp;

		internal ExcelState()
		{
			this.InitializeComponent();
		}

		internal static List<ExcelHelper.InputItem> inputItems = new List<ExcelHelper.InputItem>();
	}
}
