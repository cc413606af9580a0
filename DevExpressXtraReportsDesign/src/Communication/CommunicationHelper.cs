/*
 * Lets a designer call asynchronous remote-server operations as if they were synchronous, and
 * turns error records sent back by the server into the report diagnostics types.
 * ExecuteAsyncMethod starts the task from the supplied delegate and hands it to WaitTask with a
 * timeout and an optional cancellation token. It returns the task's result, or default(T) when the
 * call fails and throwOnError is false. Each call logs its elapsed time at Debug level, and any
 * exception is logged at Error level first. The ErrorDataInfoExtensions methods copy fields across
 * and parse the enum names received as strings.
 */
using System;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Diagnostics;
using System.Runtime.CompilerServices;
using DevExpress.Utils;
using DevExpress.XtraReports.Design.VSCore;
using DevExpress.XtraReports.Design.VSCore.DataContracts;
using DevExpress.XtraReports.Diagnostics;
using DevExpress.XtraReports.UI;
using DevExpress.XtraPrinting.Preview;


namespace DevExpress.XtraReports.Design.Communication {
    public class BaseWrapper : BaseDesignerService {
        protected IDesignerServerBase DesignerServer { get; }
        /// <summary>
        /// Default timeout handed to WaitTask by both ExecuteAsyncMethod overloads when the caller
        /// gives none.
        /// </summary>
        const int asyncOperationTimeout = 20000;

        public BaseWrapper(IBackgroundService backgroundService, IDesignerServerBase designerServer, Action<LogMessageType, string> logMessage) : base(backgroundService, logMessage) {
            DesignerServer = designerServer;
        }

        /// <summary>
        /// Supplies a do-nothing logger, so LogMessage can be called everywhere without a null
        /// check.
        /// </summary>
        public BaseWrapper(IBackgroundService backgroundService, IDesignerServerBase designerServer) : this(backgroundService, designerServer, (msgLvl, x) => { }) {
        }
        /// <summary>
        /// CallerMemberName fills methodName with the calling member's name, so log lines name the
        /// RPC without the caller passing it. With throwOnError false, any failure ends in return
        /// default(T), for example null for a reference type or 0 for an int. The finally block
        /// logs the elapsed time in every case, including a rethrow.
        /// </summary>
        protected virtual T ExecuteAsyncMethod<T>(Func<Task<T>> func, [CallerMemberName] string methodName = null, int timeout = asyncOperationTimeout, bool throwOnError = false, CancellationToken cancellationToken = default(CancellationToken)) {
            var sw = Stopwatch.StartNew();
            try {
                var task = func();
                WaitTask(task, timeout, cancellationToken);
                // Read only after WaitTask returns; a faulted task throws here, and the catch
                // block below handles it like any other failure.
                return task.Result;
            }
            catch(Exception e) {
                LogMessage(LogMessageType.Error, string.Format("{0}: Exception: {1}", methodName, e));
                if(throwOnError) {
                    // Rethrows the exception as RemoteExceptionHelper.UnwrapRemoteException gives
                    // it back, not the caught wrapper.
                    throw RemoteExceptionHelper.UnwrapRemoteException(e);
                }
            }
            finally {
                LogMessage(LogMessageType.Debug, string.Format("{0}(RPC). Elapsed = {1}.", methodName, sw.Elapsed));
            }
            return default(T);
        }

        /// <summary>
        /// Same flow as the generic overload, but with no result and no cancellation parameter:
        /// WaitTask always receives CancellationToken.None.
        /// </summary>
        protected virtual void ExecuteAsyncMethod(Func<Task> func, [CallerMemberName] string methodName = null, int timeout = asyncOperationTimeout, bool throwOnError = false) {
            var sw = Stopwatch.StartNew();
            try {
                var task = func();
                WaitTask(task, timeout, CancellationToken.None);
                return;
            }
            catch(Exception e) {
                LogMessage(LogMessageType.Error, string.Format("{0}: Exception: {1}", methodName, e));
                if(throwOnError) {
                    throw RemoteExceptionHelper.UnwrapRemoteException(e);
                }
            }
            finally {
                LogMessage(LogMessageType.Debug, string.Format("{0}(RPC). Elapsed = {1}.", methodName, sw.Elapsed));
            }
        }
    }

    static class ErrorDataInfoExtensions {
        public static DevExpress.XtraReports.Diagnostics.ErrorData ToErrorData(this ScriptErrorDataInfo errorInfo) {
            ErrorSource errorSource;
            // The TryParse result is ignored: a missing or unknown name leaves the out variable at
            // the enum's zero value, and no exception is raised.
            Enum.TryParse(errorInfo.ErrorSource, out errorSource);
            ErrorType errorType;
            Enum.TryParse(errorInfo.ErrorType, out errorType);
            return new DevExpress.XtraReports.Diagnostics.ErrorData() {
                Code = errorInfo.Code,
                Data = new ScriptData() {
                    Column = errorInfo.Column,
                    Line = errorInfo.Line,
                    Error = errorInfo.Error
                },
                Description = errorInfo.Description,
                ErrorSource = errorSource,
                ErrorType = errorType,
                Message = errorInfo.Message
            };
        }
        public static ControlErrorData ToControlErrorData(this ControlErrorDataInfo errorInfo, XtraReport report) {
            // Matches the reported control by Name across all controls of the report.
            // SingleOrDefault throws if two controls share that name, and when none matches the
            // error is attached to the report itself.
            var control = report.AllControls<XRControl>().SingleOrDefault(x => x.Name == errorInfo.ControlName);
            if(control == null) control = report;
            ErrorSource errorSource;
            Enum.TryParse(errorInfo.ErrorSource, out errorSource);
            ErrorType errorType;
            Enum.TryParse(errorInfo.ErrorType, out errorType);
            return new ControlErrorData(control) {
                Code = errorInfo.Code,
                Description = errorInfo.Description,
                ErrorSource = errorSource,
                ErrorType = errorType,
                Message = errorInfo.Message
            };
        }
        /// <summary>
        /// Same mapping as the script overload, without the ScriptData block of line, column and
        /// error text.
        /// </summary>
        public static DevExpress.XtraReports.Diagnostics.ErrorData ToErrorData(this ErrorDataInfo errorInfo) {
            ErrorSource errorSource;
            Enum.TryParse(errorInfo.ErrorSource, out errorSource);
            ErrorType errorType;
            Enum.TryParse(errorInfo.ErrorType, out errorType);
            return new DevExpress.XtraReports.Diagnostics.ErrorData() {
                Code = errorInfo.Code,
                Description = errorInfo.Description,
                ErrorSource = errorSource,
                ErrorType = errorType,
                Message = errorInfo.Message
            };
        }
    }
}
