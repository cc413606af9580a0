/*
 * Raises Application.Idle while a modal dialog runs, on ticks where the filter saw no messages
 * since the previous tick. The timer first fires after 10 ms. If a message was filtered meanwhile,
 * it re-arms at 10 ms and clears the flag. Otherwise it posts RaiseIdle to the control's thread
 * and backs off to 500 ms.
 */
namespace DevExpress.XtraReports.Design.NetCore {
	using System;
	using System.Collections.Immutable;
	using System.Windows.Forms;
	using System.Threading;

	class IdleEmulatorMessageFilter : IMessageFilter, IDisposable {
		System.Threading.Timer timer;
		bool messageProcessed;
		Control control;

		public IdleEmulatorMessageFilter(Control control) {
			timer = new System.Threading.Timer(OnTimer);
			ChangeTimer(10);
			messageProcessed = false;
			this.control = control;
		}
		void OnTimer(object state) {
			if(messageProcessed) {
				ChangeTimer(10);
				messageProcessed = false;
			} else {
				if(control.IsHandleCreated)
					control.BeginInvoke(new System.Action(() => { Application.RaiseIdle(EventArgs.Empty); }));
				ChangeTimer(500);
			}
		}
		public bool PreFilterMessage(ref Message m) {
			messageProcessed = true;
			// Returning false lets every message go on to normal dispatch; the filter only records
			// activity.
			return false;
		}
		void ChangeTimer(int value) {
			// Shares the lock with Dispose, so Change is never called on a timer that has already
			// been disposed.
			lock(this) {
				if(timer != null) {
					timer.Change(value, value);
				}
			}
		}
		public void Dispose() {
			if(timer != null) {
				lock(this) {
					timer.Dispose();
					timer = null;
				}
			}
		}
	}
}
