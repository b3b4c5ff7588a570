using System;
using System.IO;
using System.Diagnostics;
using System.Reflection;
using System.Security.Principal;

namespace Generic.Log.Server
{
    public class LogServer
    {
        #region CONSTANTS

        private const string EXT_FILE   = ".TSV";
        private const string EVENT_FILE_PREFIX = "Events_";
        private const string FAIL_PROOF_PREFIX = "Fail_Proof_Log_";
        private const string SQL_QUERIES_TRACE_FILE_PREFIX = "SqlQueries_";
        private const string LOG_FOLDER = @"\log";
        private const long    MAX_LENGTH= 524288;
        
        const string ACTIVATE_TRACE_QUERY_KEY    = "TraceQuery";
        const string UNABLE_TO_SAVE_DATA     = "Unable to save log file in folder ";
        
        enum FileType {
            ErrorFile = 0,
            EventFile,
            SqlTraceFile
        }

        #endregion

        #region EVENT TRACE

        /// <summary>
        /// Save a event trace
        /// </summary>
        /// <param name="sExtraData">
        /// The optional parameter 'sExtraData' allows especialized events per application.
        /// The idea of this parameter is extend the information traced for each event. 
        /// The application trac this event must concat information usiong ',' such 
        /// 'SourceServer,AccountNumber,IdCluster,ID_SERVER,ID_USER'. This information
        /// will be traced at the end of the description that send on the first parameter
        /// 'sEventDescription'
        /// </param>
        public static void SaveEventInLogFile(string sEventDescription, params string[] sExtraData)
        {
            try
            {
                string sEventLogLine;
                string sAssemblySource = Assembly.GetCallingAssembly().GetName().Name;

                sEventLogLine = GetLogLineHeader() +
                                sEventDescription + '\t' + 
                                string.Join(",", sExtraData);

                SaveDataInFile(sAssemblySource, sEventLogLine, FileType.EventFile);
            }
            catch (Exception) {
            }
        }

        #endregion

        #region ERROR TRACE

        /// <summary>
        /// Save an error trace with the description, assembly, class, method and line of the exception
        /// </summary>
        /// <param name="sExtraData">Extra information traced in the STATEMENT column, joined with ','</param>
        public static void SaveErrorInLogFile(Exception oException, params string[] sExtraData)
        {
            try
            {
                string sAssembly = "";
                string sClass    = "";
                string sMethod   = "";
                MethodBase oMethod = oException.TargetSite;
                StackFrame oFrame  = new StackTrace(oException, true).GetFrame(0);

                if (oMethod != null && oMethod.DeclaringType != null)
                {
                    sAssembly = oMethod.DeclaringType.Assembly.GetName().Name;
                    sClass    = oMethod.DeclaringType.FullName;
                    sMethod   = oMethod.Name;
                }

                SaveErrorLine(Assembly.GetCallingAssembly().GetName().Name,
                              oException.Message, sAssembly, sClass, sMethod,
                              oFrame == null ? "" : oFrame.GetFileLineNumber().ToString(),
                              string.Join(",", sExtraData));
            }
            catch (Exception) {
            }
        }

        /// <summary>
        /// Save an error trace with its description only
        /// </summary>
        public static void SaveErrorInLogFile(string sErrorDescription)
        {
            SaveErrorLine(Assembly.GetCallingAssembly().GetName().Name, sErrorDescription, "", "", "", "", "");
        }

        private static void SaveErrorLine(string sAssemblySource, string sDescription, string sAssembly, string sClass,
                                          string sMethod, string sLine, string sStatement)
        {
            try
            {
                string sErrorLogLine = GetLogLineHeader() +
                                       sDescription + '\t' + sAssembly + '\t' + sClass + '\t' +
                                       sMethod + '\t' + sLine + '\t' + sStatement;

                SaveDataInFile(sAssemblySource, sErrorLogLine, FileType.ErrorFile);
            }
            catch (Exception) {
            }
        }

        #endregion

        #region SAVE IN MACHINE EVENT LOG

        /// <summary>
        /// Escribe en el registro de eventos de windows (Visor de eventos)
        /// </summary>
        /// <param name="sApplicationName">Nombre de la aplicación que la llama</param>
        /// <param name="sMessage">MEnsaje de error o informacion que se traza</param>
        public static void SaveInMachineApplicationLog(string sApplicationName, 
                                                          string sMessage,
                                                          EventLogEntryType iMessageType, 
                                                          int iMessageCode)
        {
            try
            {
                EventLog.WriteEntry(sApplicationName, sMessage, iMessageType, iMessageCode);
            }
            catch (Exception) {
            }
        }

        /// <summary>
        /// Escribe en el registro de eventos de windows (Visor de eventos)
        /// </summary>
        /// <param name="sApplicationName">Nombre de la aplicación que la llama</param>
        /// <param name="sMessage">MEnsaje de error o informacion que se traza</param>
        public static void SaveInMachineApplicationLog(string sApplicationName, 
                                                       string sMessage,
                                                       EventLogEntryType iMessageType)
        {
            SaveInMachineApplicationLog(sApplicationName, sMessage, iMessageType, 0);
        }
        
        /// <summary>
        /// Escribe en el registro de eventos de windows (Visor de eventos)
        /// </summary>
        /// <param name="sApplicationName">Nombre de la aplicación que la llama</param>
        /// <param name="sMessage">MEnsaje de error o informacion que se traza</param>
        public static void SaveInMachineApplicationLog(string sApplicationName, string sMessage)
        {
            SaveInMachineApplicationLog(sApplicationName, sMessage, EventLogEntryType.Information);
        }

        #endregion

        #region WRITE DATA IN LOG FILE

        /// <param name="sAssemblySource">
        ///     This argument lets to read the name of the file event log in web apps
        ///     If the programmer call this method from a web app and he don't send it
        ///     this argument the app can't create the file knowed by 'FriendlyName' method
        /// </param>
        private static void SaveDataInFile(string sAssemblySource, string sData, FileType iFileType)
        {
            StreamWriter oStreamWriter = null;

            string sAssemblyPath   = "";
            string sLogFolder      = "";
            string sLogFileName    = "";
            bool   bExistsLogFile  = false;

            try
            {
                Assembly oAssembly = Assembly.GetCallingAssembly();

                sAssemblyPath      = Path.GetDirectoryName(new Uri(oAssembly.CodeBase).LocalPath);
                sLogFolder         = sAssemblyPath + LOG_FOLDER;

                if (!Directory.Exists(sLogFolder))
                    Directory.CreateDirectory(sLogFolder);
            }
            catch { }

            try
            {
                try
                {
                    switch (iFileType)
                    {
                        case FileType.ErrorFile:
                            sLogFileName = GetLogFileName(sAssemblySource);
                            break;
                        case FileType.EventFile:
                            sLogFileName = EVENT_FILE_PREFIX + GetLogFileName(sAssemblySource);
                            break;
                        case FileType.SqlTraceFile:
                            sLogFileName = SQL_QUERIES_TRACE_FILE_PREFIX + GetLogFileName(sAssemblySource);
                            break;
                    }

                    oStreamWriter = GetStreamWriter(sLogFolder, sLogFileName, ref bExistsLogFile);

                    if (!bExistsLogFile)
                        WriteHeaders(oStreamWriter, iFileType);

                    sData = sTextWithoutLF(sData);

                    oStreamWriter.WriteLine(sData);
                    oStreamWriter.Flush();
                    oStreamWriter.Close();
                }
                catch (Exception)
                {
                    SaveInMachineApplicationLog(sLogFileName, UNABLE_TO_SAVE_DATA + sLogFolder,
                                                EventLogEntryType.Error);
                }
            }
            finally
            {
                if (oStreamWriter != null) oStreamWriter.Close();
                oStreamWriter = null;
            }
        }

        #endregion

        #region HELP METHODS

        /// <returns> GENERIC LINE HEADER FOR ALL LOG LINE </returns>
        private static string GetLogLineHeader()
        {
            string sCurrentDateTime = DateTime.Now.ToString();

            return
                sCurrentDateTime            + '\t' +
                WindowsIdentity.GetCurrent().Name  + '\t' +
                Environment.MachineName        + '\t' +
                Environment.OSVersion.ToString()   + '\t' +
                Environment.Version.ToString()     + '\t';
        }

        private static string GetLogFileName(string sLogFileNameForWebApps)
        {
            string sLogFileName = "";

            try
            {
                if (AppDomain.CurrentDomain.FriendlyName.IndexOf("w3svc", StringComparison.OrdinalIgnoreCase) > -1)
                    sLogFileName = sLogFileNameForWebApps;
                else
                    sLogFileName = AppDomain.CurrentDomain.FriendlyName;
            }
            catch (Exception) { }

            return sLogFileName;
        }

        private static StreamWriter GetStreamWriter(string sLogFolder, string sLogFileName, ref bool bExistsLogFile)
        {
            StreamWriter oStreamWriter       = null;
            string       sLogFileNameComplet;
            bool         bKeepTrying         = true;
            byte         byteFileNameNumber  = 1;

            try
            {
                sLogFileNameComplet = sLogFolder + "\\" + sLogFileName + EXT_FILE;

                while (bKeepTrying)
                {
                    try  // try to open/create the current log file
                    {
                        bExistsLogFile = File.Exists(sLogFileNameComplet);
                        oStreamWriter  = new StreamWriter(sLogFileNameComplet, true);

                        bKeepTrying = false;
                    }
                    catch (Exception)
                    {
                        byteFileNameNumber += 1;

                        if (byteFileNameNumber > 3)
                        {
                            throw;
                        }
                        else
                        {
                            sLogFileNameComplet = sLogFolder + "\\" + sLogFileName +
                                                  byteFileNameNumber.ToString() + EXT_FILE;
                        }
                    }
                }

                if (bExistsLogFile && byteFileNameNumber <= 3)
                {   
                    //  Is the current log file greater than maximal length
                    if (oStreamWriter.BaseStream.Length > MAX_LENGTH)
                    {
                        oStreamWriter.Close();
                        oStreamWriter = GetEmptyStreamWriter(sLogFileNameComplet);

                        // Where the file could not be kept aside, the lines go on at its end
                        bExistsLogFile = oStreamWriter == null;
                        if (bExistsLogFile) oStreamWriter = new StreamWriter(sLogFileNameComplet, true);
                    }
                }
            }
            catch (Exception)
            {
                oStreamWriter = new StreamWriter(sLogFolder + "\\" + FAIL_PROOF_PREFIX
                                                 + sLogFileName + EXT_FILE, true);
            }

            return oStreamWriter;
        }

        private static StreamWriter GetEmptyStreamWriter(string sLogFileName)
        {
            string sSufix;
            bool bCopyFailed = false;
            StreamWriter oStreamWriter = null;

            try
            {
                sSufix = DateTime.Now.ToString();

                sSufix = sSufix.Replace("/", "_");
                sSufix = sSufix.Replace(":", "_");
                sSufix = sLogFileName.Substring(0, sLogFileName.Length - EXT_FILE.Length) + "_" +
                         sSufix + EXT_FILE;

                File.Copy(sLogFileName, sSufix, true);
                bCopyFailed = false;
            }
            catch
            {
                bCopyFailed = true;
            }

            try
            { 
                if (!bCopyFailed)
                {
                    File.Delete(sLogFileName);
                    oStreamWriter = new StreamWriter(sLogFileName);
                }
            }
            catch { }

            return oStreamWriter;
        }

        private static void WriteHeaders(StreamWriter oStreamWriter, FileType iFileType)
        {
            string sLogHeader = "DATE" + '\t' +
                                "USER" + '\t' +
                                "MACHINE NAME" + '\t' +
                                "OSVERSION" + '\t' +
                                "CLR VERSION" + '\t';

            switch (iFileType)
            {
                case FileType.ErrorFile:
                    sLogHeader += "DESCRIPTION" + '\t' + 
                                  "ASSEMBLY" + '\t' + 
                                  "CLASS/MODULE" + '\t' + 
                                  "METHOD" + '\t' + 
                                  "LINE" + '\t' + 
                                  "STATEMENT";
                    break;
                case FileType.EventFile:
                    sLogHeader += "DESCRIPTION" + '\t' +
                                  "COMMENTS";
                    break;
                case FileType.SqlTraceFile:
                    sLogHeader += "QUERY";
                    break;
            }   

            oStreamWriter.WriteLine(sLogHeader);
            oStreamWriter.Flush();
        }

        /// <summary>
        /// Check the argument sText to avoid LF and return it without LF
        /// </summary>
        private static string sTextWithoutLF(string sText)
        {
            string sNewText = "";
            try
            {
                sNewText = sText.Replace("\n", "");
            }
            catch { }

            return sNewText;
        }

        #endregion
    }
}
