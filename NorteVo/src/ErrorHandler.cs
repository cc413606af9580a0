/*
 * Reports an exception by building a text report from the caller's details and the exception, then
 * showing it in a message box if asked, writing it to the Windows Application event log, and
 * emailing it through MailKit when an SMTP server is given. The shorter overloads all forward to
 * the full overload, filling the remaining parameters with nulls, zero or false, so they never
 * send email. The whole report runs inside a catch-all, so a failure while reporting is never
 * passed back to the caller.
 */
using MailKit.Net.Smtp;
using MimeKit;
using Newtonsoft.Json;
using System;
using System.Diagnostics;
using System.Security.Principal;
using System.Threading;
using System.Web;
using System.Windows.Forms;

namespace NorteVo
{
    public class ErrorHandler
    {
        public static void UnhandledExceptionHandler(Exception ex, string pMoreInfo, bool pDebug, bool pDisplayErrorBox, string pUserId, string pApplication)
        {
            // The "Unknown" string fills the version slot and the result of
            // RegistrationInformation.GetIPAddress() fills the company name slot, so the IP
            // address appears wherever the company name is printed.
            UnhandledExceptionHandler( ex, pMoreInfo, pDebug, pDisplayErrorBox, pUserId, pApplication, "Unknown", RegistrationInformation.GetIPAddress(), null, null, 0, false, null, null);
        }

        public static void UnhandledExceptionHandler( Exception ex, string pMoreInfo, bool pDebug, bool pDisplayErrorBox, string pUserId, string pApplication, string pAppVersion, string pCompanyName)
        {
            UnhandledExceptionHandler(ex, pMoreInfo, pDebug, pDisplayErrorBox, pUserId, pApplication, pAppVersion, pCompanyName, null, null, 0, false, null, null);
        }
        public static void UnhandledExceptionHandler(Exception ex, string pMoreInfo, bool pDebug, bool pDisplayErrorBox, string pUserId, string pApplication, string pAppVersion, string pCompanyName, string pAttachmentFileName)
        {
            UnhandledExceptionHandler(ex, pMoreInfo, pDebug, pDisplayErrorBox, pUserId, pApplication, pAppVersion, pCompanyName, pAttachmentFileName, null, 0, false, null, null);
        }
        /// <summary>
        /// Details are appended to pMoreInfo in a fixed order: application, version, user, then the
        /// exception's source, message and stack trace, each on its own line. A null pMoreInfo
        /// concatenates as empty, so the report then begins with a line break.
        /// </summary>
        public static void UnhandledExceptionHandler( Exception ex, string pMoreInfo = null, bool pDebug = false, bool pDisplayErrorBox = false, string pUserId = null, string pApplication = null, string pAppVersion = null, string pCompanyName = null, string pAttachmentFileName = null, string pSMTPServer = null, int pSMTPServerPort = 0, bool pSMTPServerUseSSL = false, string pSMTPUserID = null, string pSMTPPassword = null)
        {
            try
            {
                if (pApplication != null)
                {
                    pMoreInfo = pMoreInfo + Environment.NewLine + "Application: " + pApplication;
                }
                if (pAppVersion != null)
                {
                    pMoreInfo = pMoreInfo + Environment.NewLine + "Version: " + pAppVersion;
                }
                if (pUserId != null)
                {
                    pMoreInfo = pMoreInfo + Environment.NewLine + "User ID: " + pUserId;
                }
                if (ex.Source != null)
                {
                    pMoreInfo = pMoreInfo + Environment.NewLine + "Source: " + ex.Source;
                }
                if (ex.Message != null)
                {
                    pMoreInfo = pMoreInfo + Environment.NewLine + "Message : " + ex.Message;
                }
                if (ex.StackTrace != null)
                {
                    pMoreInfo = pMoreInfo + Environment.NewLine + "StackTrace: " + ex.StackTrace;
                }
                if (pDisplayErrorBox)
                {
                    if (pDebug)
                    {
                        // Debug mode shows the full report, stack trace included.
                        MessageBox.Show("An error occurred. " + Environment.NewLine + Environment.NewLine + "Message: " + ex.Message + Environment.NewLine + "Additional Info: " + pMoreInfo, pCompanyName + " " + pUserId + " " + pApplication + " " + pAppVersion, MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1);
                    }
                    else
                    {
                        // Outside debug mode the inner exception's message is preferred, and the
                        // report is appended only when it is under 150 characters: a 149-character
                        // report is shown, a 150-character one is dropped.
                        MessageBox.Show("An error occurred. " + Environment.NewLine + Environment.NewLine + "Message: " + (ex.InnerException == null ? ex.Message : ex.InnerException.Message).ToString() + (pMoreInfo.Length < 150 ? Environment.NewLine + pMoreInfo : ""), pCompanyName + " " + pUserId + " " + pApplication + " " + pAppVersion, MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1);
                    }
                }

                //Log in Event Log
                string lEventSourceName = pApplication + " v" + pAppVersion;
                // The source name joins application and version, e.g. "Billing v2.1". If checking
                // for or creating the source throws, the entry is written under the source
                // "Application" instead; the outer catch ignores any write failure so the email
                // step still runs.
                try
                {
                    try
                    {
                        if (!EventLog.SourceExists(lEventSourceName))
                        {
                            EventLog.CreateEventSource(lEventSourceName, "Application");
                        }
                    }
                    catch
                    {
                        lEventSourceName = "Application";
                    }

                    using (EventLog l = new EventLog("Application"))
                    {
                        l.Source = lEventSourceName;
                        l.WriteEntry("An error occurred. " + Environment.NewLine + pMoreInfo, EventLogEntryType.Error);
                    }
                }
                catch { }

                //Email support
                if (!string.IsNullOrEmpty(pSMTPServer))
                {
                    using SmtpClient c = new SmtpClient();
                    c.Connect(pSMTPServer, pSMTPServerPort, pSMTPServerUseSSL);
                    c.Authenticate(pSMTPUserID, pSMTPPassword);
                    // 30 * 60 * 1000 is 1,800,000 ms, i.e. 30 minutes; it is set after connecting
                    // and authenticating, so it covers the send that follows.
                    c.Timeout = 30 * 60 * 1000;

                    MimeMessage message = new MimeMessage();
                    // Display name and address of the sender are both built from the application
                    // name.
                    message.From.Add(new MailboxAddress(pApplication + "_Errors@errors-desk.example", pApplication + "_Errors@errors-desk.example"));
                    message.To.Add(new MailboxAddress("Errors@errors-desk.example", "Errors@errors-desk.example"));
                    BodyBuilder builder = new BodyBuilder();
                    // A missing or unreadable attachment is skipped and the email is still sent
                    // without it.
                    if (pAttachmentFileName != null)
                    {
                        try
                        {
                            builder.Attachments.Add(pAttachmentFileName);
                        }
                        catch (Exception ex2)
                        {
                        }
                    }
                    // The exception message becomes the subject and the body starts empty; in the
                    // fallback the message moves into the body under a generic subject.
                    try
                    {
                        message.Subject = ex.Message;
                        builder.TextBody = "";
                    }
                    catch (Exception ex2)
                    {
                        message.Subject = "Application Error";
                        builder.TextBody = "Message: " + ex.Message + Environment.NewLine;
                    }

                    // Each machine detail that follows is looked up in its own try block, so one
                    // failed lookup drops only that line.
                    builder.TextBody += "Client: " + pCompanyName + Environment.NewLine + "ComputerName: " + SystemInformation.ComputerName + Environment.NewLine;
                    try
                    {
                        builder.TextBody += "UserName: " + WindowsIdentity.GetCurrent().Name + Environment.NewLine;
                    }
                    catch (Exception ex2)
                    {
                    }
                    try
                    {
                        builder.TextBody += "DomainName: " + System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().DomainName + Environment.NewLine;
                    }
                    catch (Exception ex2)
                    {
                    }
                    try
                    {
                        builder.TextBody += "HostNameName: " + System.Net.NetworkInformation.IPGlobalProperties.GetIPGlobalProperties().HostName + Environment.NewLine;
                    }
                    catch (Exception ex2)
                    {
                    }
                    // The full report built above ends the body.
                    builder.TextBody += pMoreInfo;
                    try
                    {
                        message.Body = builder.ToMessageBody();
                        c.Send(message);
                    }
                    catch (Exception ex2)
                    {
                        // A failed send is reported only when both debug and display flags are
                        // set; otherwise it is silently ignored.
                        if (pDebug & pDisplayErrorBox)
                        {
                            MessageBox.Show("An error occurred whilst sending the error message to Support@errors-desk.example " + Environment.NewLine + Environment.NewLine + "Message: " + ex2.Message + Environment.NewLine + "Inner Exception: " + ex2.InnerException + Environment.NewLine + "Stack Exception: " + ex2.StackTrace, pCompanyName + " " + pUserId + " " + pApplication + " " + pAppVersion, MessageBoxButtons.OK, MessageBoxIcon.Hand, MessageBoxDefaultButton.Button1);
                        }
                    }
                    finally
                    {
                        // Runs whether or not the send succeeded; true asks MailKit to send QUIT
                        // before closing the connection.
                        c.Disconnect(true);
                    }
                }
            }
            catch
            {
            }
        }

    }
}
