using Microsoft.Vbe.Interop;
using System;

/// <summary>
/// This class implements compile-time type safe events for IDispCommandBarControlEvents
/// </summary>
namespace VBACodeAssistantPro
{
    public class CommandBarControlEventsSink : _dispCommandBarControlEvents
	{
        public event EventHandler<DispatcherEventArgs<Object>> CommandBarControlClick;

		/// <summary>
		/// Raises CommandBarControlClick with the clicked control. handled and CancelDefault are
		/// left as received.
		/// </summary>
		public void Click(object CommandBarControl, ref bool handled, ref bool CancelDefault)
		{
            CommandBarControlClick?.Invoke(this, new DispatcherEventArgs<Object>(CommandBarControl));
        }
    }
}
