/*
 * Measures elapsed wall-clock time between two explicit capture calls using the Windows
 * high-resolution performance counter. The counter frequency is read once in the constructor.
 * Callers must call CaptureStart, then CaptureEnd, then ElapsedMilliseconds.
 */
using System.ComponentModel;
using System.Runtime.InteropServices;
using System.Threading;

internal sealed class PerformanceTimer
{
	[DllImport("Kernel32.dll", EntryPoint = "QueryPerformanceCounter")]
	private static extern bool QueryPerformanceCounter(out long lpPerformanceCount);

	[DllImport("Kernel32.dll", EntryPoint = "QueryPerformanceFrequency")]
	private static extern bool QueryPerformanceFrequency(out long lpFrequency);

	public PerformanceTimer()
	{
		startTicks = 0L;
		endTicks = 0L;
		// Without a valid frequency the division in ElapsedMilliseconds would be meaningless.
		// Construction therefore fails with a Win32Exception built from the last Win32 error.
		if (!QueryPerformanceFrequency(out frequency))
		{
			throw new Win32Exception();
		}
	}

	public void CaptureStart()
	{
		// Sleep(0) gives up the rest of the current time slice before the start tick is read, so
		// the measured span is less likely to begin just before the thread is preempted.
		Thread.Sleep(0);
		QueryPerformanceCounter(out startTicks);
	}

	public void CaptureEnd()
	{
		QueryPerformanceCounter(out endTicks);
	}

	public int ElapsedMilliseconds()
	{
		// Ticks are converted to milliseconds and truncated toward zero. For example, a frequency
		// of 10,000,000 and a tick difference of 25,000,000 gives 2500. With no captures both
		// ticks are 0, so the result is 0. If CaptureEnd is not called after CaptureStart, the
		// result can be negative.
		return (int)((double)(endTicks - startTicks) * 1000.0 / (double)frequency);
	}

	private long startTicks;

	private long endTicks;

	private long frequency;
}
