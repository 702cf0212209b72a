// Stand-in for E8Hook, a Windows hook library: no Windows hooks exist here. The host (or a test)
// delivers a key with HookManager.Instance.Deliver, which passes it to the registered keyboard
// hook, as Windows calls a WH_KEYBOARD hook; KeyboardInfo reports the keys held meanwhile.
using System;
using System.Collections.Generic;
using System.Windows.Forms;

namespace E8Hook
{
    public enum HookType { WH_KEYBOARD = 2 }

    public static class CustomHookProc
    {
        public delegate void HookProcHandler(int nCode, IntPtr wParam, IntPtr lParam);
    }

    public class HookManager
    {
        public static HookManager Instance { get; } = new HookManager();

        readonly Dictionary<HookType, CustomHookProc.HookProcHandler> hooks = new Dictionary<HookType, CustomHookProc.HookProcHandler>();

        /// <summary>Set by a hook procedure to swallow the key it is handling.</summary>
        public bool bKillKey { get; set; }

        public void RegisterHook(HookType type, CustomHookProc.HookProcHandler handler) => hooks[type] = handler;

        public void Unregister(HookType type) => hooks.Remove(type);


        /// <summary>
        /// Delivers a key press to the keyboard hook while the modifiers are held, as Windows does;
        /// returns true when the hook swallowed the key.
        /// </summary>
        public bool Deliver(Keys key, Keys modifiers = Keys.None)
        {
            using (KeyboardInfo.Press(key, modifiers))
            {
                bKillKey = false;
                if (hooks.TryGetValue(HookType.WH_KEYBOARD, out var hook)) hook(0, (IntPtr)(int)key, IntPtr.Zero);
                return bKillKey;
            }
        }
    }

    public struct KeyStateInfo
    {
        public KeyStateInfo(bool isPressed) { IsPressed = isPressed; }
        public bool IsPressed { get; }
    }

    public static class KeyboardInfo
    {
        internal static Keys Held, Down;

        /// <summary>The key and modifiers are held down until the result is disposed.</summary>
        public static IDisposable Press(Keys key, Keys modifiers)
        {
            var saved = (Held, Down);
            Held = modifiers;
            Down = key;
            return new Release(() => (Held, Down) = saved);
        }

        sealed class Release : IDisposable
        {
            readonly Action action;
            public Release(Action action) { this.action = action; }
            public void Dispose() => action();
        }

        public static KeyStateInfo GetKeyState(Keys key)
        {
            bool pressed = key == Down
                || (key == Keys.ControlKey && (Held & Keys.Control) != 0)
                || (key == Keys.ShiftKey && (Held & Keys.Shift) != 0)
                || (key == Keys.Alt && (Held & Keys.Alt) != 0);
            return new KeyStateInfo(pressed);
        }
    }
}
