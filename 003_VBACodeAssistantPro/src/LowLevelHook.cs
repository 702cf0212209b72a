using System;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Threading;

[PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
internal sealed class LowLevelHook
{
    private bool enabled = true;
    internal IntPtr hookHandle = IntPtr.Zero;
    internal dj hookDelegate;
    private Action<hl> callbacks;
    internal bool isHooked;

    internal bool GetEnabled()
    {
        bool result = enabled;
        return result;
    }

    private void SetEnabled(bool arg_value_0)
    {
        this.enabled = arg_value_0;
    }

    internal void AddCallback(Action<hl> arg_callback_0)
    {
        Action<hl> val = this.callbacks;
        while (true)
        {
            Action<hl> val4 = val;
            Action<hl> val2 = (Action<hl>)Delegate.Combine(val4, arg_callback_0);
            val = Interlocked.CompareExchange(ref this.callbacks, val2, val4);
            if ((object)val == (object)val4)
                break;
        }
    }

    internal void RemoveCallback(Action<hl> arg_callback_0)
    {
        Action<hl> val = this.callbacks;
        while (true)
        {
            Action<hl> val4 = val;
            Action<hl> val2 = (Action<hl>)Delegate.Remove(val4, arg_callback_0);
            val = Interlocked.CompareExchange(ref this.callbacks, val2, val4);
            if ((object)val == (object)val4)
                break;
        }
    }

    internal void Install()
    {
        if (this.hookHandle == IntPtr.Zero)
        {
            this.SetEnabled(false);
            this.hookDelegate = new dj(HookProc);
            this.hookHandle = ez.bac(12, this.hookDelegate, IntPtr.Zero, ez.bac());
            Thread.Sleep(1);
            if (AppContext.pc().pa.yp().yx())
            {
                KeyboardHookHandler.AttachToEditorWindow();
            }
        }
    }

    private IntPtr HookProc(int p0, IntPtr p1, IntPtr p2)
    {
        try
        {
            if (p0 == 0)
            {
                hl val2 = (hl)Marshal.PtrToStructure(p2, typeof(hl));
                Action<hl> arg_callback_0 = this.callbacks;
                if (arg_callback_0 != null)
                {
                    arg_callback_0.Invoke(val2);
                }
            }
        }
        catch (Exception)
        {
            return ez.bac(IntPtr.Zero, p0, p1, p2);
        }

        return ez.bac(this.hookHandle, p0, p1, p2);
    }

    internal void Uninstall()
    {
        if (this.hookHandle != IntPtr.Zero)
        {
            ez.bae(this.hookHandle);
            this.hookHandle = IntPtr.Zero;
            this.SetEnabled(true);
        }
    }
}
