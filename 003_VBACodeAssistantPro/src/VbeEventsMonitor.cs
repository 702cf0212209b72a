/*
 * Subscribes a single process-wide monitor to the VBA editor's VBComponents COM events. Connect
 * finds the connection point for _dispVBComponentsEvents on the given collection, advises a
 * VBComponentsEventsSink and attaches four handlers to it; Dispose detaches those handlers and
 * unadvises with the stored cookie. Static flags make Connect return early once a connection has
 * succeeded and let the Dispose cleanup run only once, and only the activation handler acts,
 * showing a message box.
 */
using System;
using System.Windows.Forms;
using Microsoft.Vbe.Interop;
using Scripting;
using Extensibility;
using System.Runtime.InteropServices;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using Microsoft.Win32;
using System.Data.SQLite;
using System.Runtime.InteropServices.ComTypes;
using System.Security;
using VBACodeAssistantPro;

internal sealed class VbeEventsMonitor
{
    private static VbeEventsMonitor instance;

    private VBComponentsEventsSink eventsSink;

    private IConnectionPoint connectionPoint;

    /// <summary>
    /// Token returned by Advise; Unadvise must receive this same value to end the subscription.
    /// </summary>
    private int cookie;

    /// <summary>
    /// Static, so it is shared by all instances; it stays true after Dispose, so a later Connect
    /// does nothing.
    /// </summary>
    private static bool isConnected;

    private static bool isDisposed;

    static VbeEventsMonitor()
    {
        isDisposed = false;
        isConnected = false;
        SetInstance(new VbeEventsMonitor());
    }

    public static VbeEventsMonitor GetInstance()
    {
        return instance;
    }

    private static void SetInstance(VbeEventsMonitor b)
    {
        instance = b;
    }

    public void Dispose()
    {
        this.Dispose(true);
        GC.SuppressFinalize(this);
    }

    /// <summary>
    /// Cleans up only on the first call; both the public Dispose path and any other caller detach
    /// the handlers and unadvise, since the disposing flag does not change what runs.
    /// </summary>
    private void Dispose(bool disposing)
    {
        if (!isDisposed)
        {
            if (this.eventsSink != null)
            {
                this.eventsSink.VBComponentActivated -= new EventHandler<DispatcherEventArgs<VBComponent>>(this.OnComponentActivated);
                this.eventsSink.VBComponentAdded -= new EventHandler<DispatcherEventArgs<VBComponent>>(this.OnComponentAdded);
                this.eventsSink.VBComponentSelected -= new EventHandler<DispatcherEventArgs<VBComponent>>(this.OnComponentSelected);
                this.eventsSink.VBComponentRemoved -= new EventHandler<DispatcherEventArgs<VBComponent>>(this.OnComponentRemoved);
            }
            if (this.connectionPoint != null)
            {
                this.connectionPoint.Unadvise(this.cookie);
            }
        }
        VbeEventsMonitor.isDisposed = true;
    }

    public void Connect(VBComponents b)
    {
        if (VbeEventsMonitor.isConnected)
        {
            return;
        }
        this.eventsSink = new VBComponentsEventsSink();
        // The cast goes through COM QueryInterface and throws InvalidCastException if the
        // collection does not expose a connection point container.
        IConnectionPointContainer connectionPointContainer = (IConnectionPointContainer)b;
        Guid guid = typeof(_dispVBComponentsEvents).GUID;
        connectionPointContainer.FindConnectionPoint(ref guid, out this.connectionPoint);
        this.connectionPoint.Advise(this.eventsSink, out this.cookie);
        this.eventsSink.VBComponentActivated += new EventHandler<DispatcherEventArgs<VBComponent>>(this.OnComponentActivated);
        this.eventsSink.VBComponentAdded += new EventHandler<DispatcherEventArgs<VBComponent>>(this.OnComponentAdded);
        this.eventsSink.VBComponentSelected += new EventHandler<DispatcherEventArgs<VBComponent>>(this.OnComponentSelected);
        this.eventsSink.VBComponentRemoved += new EventHandler<DispatcherEventArgs<VBComponent>>(this.OnComponentRemoved);
        // Set only after every earlier step has succeeded, so if any step throws, a later call
        // tries the whole connection again.
        VbeEventsMonitor.isConnected = true;
    }

    private void OnComponentRemoved(object o, DispatcherEventArgs<VBComponent> e)
    {
    }

    private void OnComponentSelected(object o, DispatcherEventArgs<VBComponent> e)
    {
    }

    private void OnComponentAdded(object o, DispatcherEventArgs<VBComponent> e)
    {
    }

    private void OnComponentActivated(object o, DispatcherEventArgs<VBComponent> e)
    {
        // Shows a modal box with a fixed text followed by the activated component's name and
        // blocks until the user closes it.
        DialogResult dialogResult = MessageBox.Show(StringTable.bir(523263404) + e.Item.Name);
    }
}
