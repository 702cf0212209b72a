using System;
using System.Windows.Forms;

/// <summary>
/// Subclasses a window handle to report WM_SIZE through the added handlers.
/// </summary>
internal sealed class ControlHandleWindow : NativeWindow
{
    private EventHandler sizeChanged;

    public ControlHandleWindow(IntPtr b)
    {
        base.AssignHandle(b);
    }

    /// <summary>
    /// If the handle does not exist yet, attaching waits for HandleCreated. The handle is released
    /// on HandleDestroyed so this wrapper never keeps a destroyed window.
    /// </summary>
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

    public void AddHandler(EventHandler b)
    {
        // Lock-free add that retries until no other thread has swapped the delegate in between, so
        // concurrent adds are not lost.
        object obj = this.sizeChanged;
        EventHandler eventHandler;
        do
        {
            eventHandler = (EventHandler)obj;
            EventHandler value = (EventHandler)Delegate.Combine(eventHandler, b);
            obj = global::System.Threading.Interlocked.CompareExchange<EventHandler>(ref this.sizeChanged, value, eventHandler);
        }
        while (obj != (object)eventHandler);
    }

    public void RemoveHandler(EventHandler b)
    {
        // Same retry loop as AddHandler, so a concurrent add and remove cannot overwrite each
        // other.
        object obj = this.sizeChanged;
        EventHandler eventHandler;
        do
        {
            eventHandler = (EventHandler)obj;
            EventHandler value = (EventHandler)Delegate.Remove(eventHandler, b);
            obj = global::System.Threading.Interlocked.CompareExchange<EventHandler>(ref this.sizeChanged, value, eventHandler);
        }
        while (obj != (object)eventHandler);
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
            // Copied to a local so that a concurrent RemoveHandler cannot null the field between
            // the check and the call.
            EventHandler eventHandler = this.sizeChanged;
            if (eventHandler != null)
            {
                eventHandler(this, new EventArgs());
            }
        }
        else if (b.Msg == 34)
        {
            // WM_CHILDACTIVATE calls 停止计时 on the tool window host.
            VBACodeAssistantPro.Connect.instance.toolWindowHost.停止计时();
        }
        // Runs for every message, so default window processing continues after the handlers.
        base.WndProc(ref b);
    }
}
