/*
 * Installs a call-window-return hook on the calling thread and passes each message it reports to a
 * multicast list of callbacks. Install and Uninstall both check hookHandle, so repeating either
 * call does nothing. Callbacks can be added or removed from any thread without locks, because the
 * list is swapped atomically.
 */
using System;
using System.Runtime.InteropServices;
using System.Security.Permissions;
using System.Threading;

[PermissionSet(SecurityAction.Demand, Name = "FullTrust")]
internal sealed class LowLevelHook
{
    private bool enabled = true;
    internal IntPtr hookHandle = IntPtr.Zero;
    /// <summary>
    /// Holds the delegate handed to native code, so it cannot be garbage-collected while Windows
    /// can still call it.
    /// </summary>
    internal CallWndRetProc hookDelegate;
    private Action<CWPRETSTRUCT> callbacks;
    internal bool isHooked;

    internal bool GetEnabled()
    {
        return enabled;
    }

    private void SetEnabled(bool value)
    {
        this.enabled = value;
    }

    internal void AddCallback(Action<CWPRETSTRUCT> callback)
    {
        Action<CWPRETSTRUCT> current = this.callbacks;
        while (true)
        {
            Action<CWPRETSTRUCT> expected = current;
            // Compare-and-swap loop: the combined list is stored only if the field still holds the
            // list it was built from. Otherwise another thread changed it, and the loop retries
            // with the new value.
            Action<CWPRETSTRUCT> updated = (Action<CWPRETSTRUCT>)Delegate.Combine(expected, callback);
            current = Interlocked.CompareExchange(ref this.callbacks, updated, expected);
            if ((object)current == (object)expected)
                break;
        }
    }

    internal void RemoveCallback(Action<CWPRETSTRUCT> callback)
    {
        Action<CWPRETSTRUCT> current = this.callbacks;
        while (true)
        {
            Action<CWPRETSTRUCT> expected = current;
            Action<CWPRETSTRUCT> updated = (Action<CWPRETSTRUCT>)Delegate.Remove(expected, callback);
            current = Interlocked.CompareExchange(ref this.callbacks, updated, expected);
            if ((object)current == (object)expected)
                break;
        }
    }

    internal void Install()
    {
        if (this.hookHandle == IntPtr.Zero)
        {
            this.SetEnabled(false);
            this.hookDelegate = new CallWndRetProc(HookProc);
            // Hook type 12 pairs with the CallWndRetProc delegate and CWPRETSTRUCT. A zero module
            // and the current thread id limit the hook to this thread.
            this.hookHandle = HookNativeMethods.SetWindowsHookEx(12, this.hookDelegate, IntPtr.Zero, HookNativeMethods.GetCurrentThreadId());
            Thread.Sleep(1);
            if (AppContext.GetInstance().Settings.AttachKeyboardHook().IsEnabled())
            {
                KeyboardHookHandler.AttachToEditorWindow();
            }
        }
    }

    private IntPtr HookProc(int nCode, IntPtr wParam, IntPtr lParam)
    {
        try
        {
            if (nCode == 0)
            {
                CWPRETSTRUCT message = (CWPRETSTRUCT)Marshal.PtrToStructure(lParam, typeof(CWPRETSTRUCT));
                // The list is read once into a local. Delegates are immutable, so an add or remove
                // made meanwhile does not change the set invoked for this message.
                Action<CWPRETSTRUCT> callback = this.callbacks;
                if (callback != null)
                {
                    callback.Invoke(message);
                }
            }
        }
        catch (Exception)
        {
            // A failing callback is swallowed, so no exception reaches native code, and the
            // message is still passed on.
            return HookNativeMethods.CallNextHookEx(IntPtr.Zero, nCode, wParam, lParam);
        }

        return HookNativeMethods.CallNextHookEx(this.hookHandle, nCode, wParam, lParam);
    }

    internal void Uninstall()
    {
        if (this.hookHandle != IntPtr.Zero)
        {
            HookNativeMethods.UnhookWindowsHookEx(this.hookHandle);
            this.hookHandle = IntPtr.Zero;
            this.SetEnabled(true);
        }
    }
}
