/*
 * Sends designer log messages to an optional logger and also echoes warnings and errors to the IDE
 * Output window. The Output window path first tries the automation object's output service, which
 * is created once and then cached. Failing that, it writes to the General pane of IVsOutputWindow,
 * creating the pane if needed.
 */
using System;
using DevExpress.XtraPrinting.Native;
using DevExpress.XtraReports.Design.Communication;
using DevExpress.XtraReports.Design.VSCore;
using EnvDTE;
using EnvDTE80;
using Microsoft.VisualStudio.Shell.Interop;

namespace DevExpress.XtraReports.Design.NetCore
{
    using System;
    using DevExpress.XtraReports.Design.Communication;
    using DevExpress.XtraReports.Design.VSCore;

    /// <summary>
    /// Its LogMessage method matches the Action&lt;LogMessageType, string&gt; shape that the
    /// designer helpers accept.
    /// </summary>
    internal class OutputWindowLogHelper
    {
        private readonly DevExpress.XtraReports.Design.Tool.Services.ILog log;
        private readonly IServiceProvider serviceProvider;
        private VSOutputService vsOutputService;
        public OutputWindowLogHelper(DevExpress.XtraReports.Design.Tool.Services.ILog log, IServiceProvider serviceProvider)
        {
            this.log = log;
            this.serviceProvider = serviceProvider;
        }

        /// <summary>
        /// An exception thrown by the logger is redirected to the Output window, so logging never
        /// throws to the caller for that reason.
        /// </summary>
        internal void LogMessage(LogMessageType messageType, string msg)
        {
            try
            {
                if (log != null)
                {
                    switch (messageType)
                    {
                        case LogMessageType.Info: log.Info(msg); break;
                        case LogMessageType.Warning: log.Warn(msg); break;
                        case LogMessageType.Error: log.Error(msg); break;

                    }
                }
            }
            catch (Exception logExc)
            {
                this.WriteOnOutputWindow(LogMessageType.Error, string.Format("GetLogMessageAction: log.{{...}} Excetion: {0}", logExc));
            }

            // The check uses bit flags, so any message type that shares a bit with Warning or
            // Error reaches the Output window as well as the log.
            const LogMessageType ownerOutputWindowLogTypes = LogMessageType.Warning | LogMessageType.Error;
            if ((messageType & ownerOutputWindowLogTypes) != 0)
            {
                this.WriteOnOutputWindow(messageType, msg);
            }
        }
        /// <summary>
        /// Each line is prefixed with the designer label, the message type and a timestamp accurate
        /// to the millisecond, and it ends with a newline.
        /// </summary>
        private void WriteOnOutputWindow(LogMessageType messageType, string textArg)
        {
            var now = System.DateTime.Now;
            var nowString = now.ToString("yyyy-MM-dd HH:mm:ss,fff");
            var text = "DevExpress XtraReport Designer " + messageType.ToString() + ": " + nowString + ": " + textArg + "\n";

            // The output service is created only once a DTE2 is available. After that it is
            // reused, and this lookup is skipped.
            if (vsOutputService == null)
            {
                var dte = serviceProvider.GetService<EnvDTE.DTE>() as EnvDTE80.DTE2;
                if (dte != null)
                {
                    vsOutputService = new VSOutputService(dte);
                }
            }
            if (vsOutputService != null)
            {
                vsOutputService.OutputString(text);
            }
            else
            {
                // Without an output window service the message is silently dropped.
                if (!(serviceProvider.GetService(typeof(SVsOutputWindow)) is IVsOutputWindow outWindow))
                {
                    return;
                }

                var guidGeneral = Microsoft.VisualStudio.VSConstants.GUID_OutWindowGeneralPane;
                // If the General pane is missing, it is created visible (1) and not cleared with
                // the solution (0). It is then fetched again and activated, and the method gives
                // up if any step fails.
                if (Microsoft.VisualStudio.ErrorHandler.Failed(outWindow.GetPane(ref guidGeneral, out var pane)) || pane == null)
                {
                    // 1 == visible
                    if (Microsoft.VisualStudio.ErrorHandler.Failed(outWindow.CreatePane(ref guidGeneral, "General", 1, 0)))
                    {
                        return;
                    }

                    if (Microsoft.VisualStudio.ErrorHandler.Failed(outWindow.GetPane(ref guidGeneral, out pane)) || pane == null)
                    {
                        return;
                    }

                    if (Microsoft.VisualStudio.ErrorHandler.Failed(pane.Activate()))
                    {
                        return;
                    }
                }

                // The result of writing is checked but ignored, so a failed write is not reported.
                Microsoft.VisualStudio.ErrorHandler.Failed(pane.OutputString(text));
            }
        }

    }
}
