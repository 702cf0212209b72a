/*
 * Subclasses a window handle so its messages pass through WndProc first. WM_SIZE raises the
 * handlers registered with AddHandler, and WM_CHILDACTIVATE calls 停止计时 on the tool window host;
 * every message then goes on to default handling. When built from a UserControl, it follows that
 * control's handle as it is created and released.
 */
using System;
using System.Windows.Forms;

internal sealed class ControlHandleWindow : NativeWindow
{
    private EventHandler sizeChanged;

    public ControlHandleWindow(IntPtr b)
    {
        base.AssignHandle(b);
    }

    public ControlHandleWindow(UserControl b)
    {
        if (b.IsHandleCreated)
        {
            base.AssignHandle(b.Handle);
        }
        else
        {
            b.HandleCreated += new EventHandler(this.OnHandleCreated);
        }
        b.HandleDestroyed += new EventHandler(this.OnHandleDestroyed);
    }

    public void AddHandler(EventHandler handler)
    {
        // A compare-exchange loop: if another thread changed the delegate between the read and the
        // swap, it retries with the new value, so no handler is lost.
        object current = this.sizeChanged;
        EventHandler expected;
        do
        {
            expected = (EventHandler)current;
            EventHandler updated = (EventHandler)Delegate.Combine(expected, handler);
            current = System.Threading.Interlocked.CompareExchange<EventHandler>(ref this.sizeChanged, updated, expected);
        }
        while (current != (object)expected);
    }

    public void RemoveHandler(EventHandler handler)
    {
        object current = this.sizeChanged;
        EventHandler expected;
        do
        {
            expected = (EventHandler)current;
            EventHandler updated = (EventHandler)Delegate.Remove(expected, handler);
            current = System.Threading.Interlocked.CompareExchange<EventHandler>(ref this.sizeChanged, updated, expected);
        }
        while (current != (object)expected);
    }

    internal void OnHandleCreated(object b, EventArgs e)
    {
        base.AssignHandle(((UserControl)b).Handle);
    }

    internal void OnHandleDestroyed(object b, EventArgs e)
    {
        this.ReleaseHandle();
    }

    protected override void WndProc(ref Message b)
    {
        if (b.Msg == 5)
        {
            // Copied to a local so a concurrent RemoveHandler cannot set it to null between the
            // check and the call.
            EventHandler eventHandler = this.sizeChanged;
            if (eventHandler != null)
            {
                eventHandler(this, new EventArgs());
            }
        }
        else if (b.Msg == 34)
        {
            VBACodeAssistantPro.Connect.instance.toolWindowHost.停止计时();
        }
        base.WndProc(ref b);
    }
}
