/*
 * Tests drive LogServer directly and through LogClient, then read back the tab-separated files it
 * writes into a "log" folder beside the assembly. Event lines go to an "Events_" file and error
 * lines to an unprefixed file, each named after the app domain and starting with a header row.
 * Tests share these files, so each one deletes or clears what it asserts on, or reads only the
 * last line.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using Generic.Log.Client;
using Generic.Log.Server;
using Xunit;

public class LogServerTests
{
    private static string LogFile(string sPrefix)
    {
        // The CodeBase URI is turned into a local path; a prefix of "" gives the error file's
        // name.
        return Path.Combine(Path.GetDirectoryName(new Uri(typeof(LogServer).Assembly.CodeBase).LocalPath), "log",
                            sPrefix + AppDomain.CurrentDomain.FriendlyName + ".TSV");
    }

    [Fact]
    public void EventAndErrorLinesGoUnderTheirHeaders()
    {
        File.Delete(LogFile("Events_"));
        File.Delete(LogFile(""));

        LogServer.SaveEventInLogFile("event one", "server", "account");
        // Throwing, rather than just constructing the exception, gives it a stack trace, which the
        // test expects to name this class and method.
        try { throw new InvalidOperationException("boom"); }
        catch (Exception oEx) { LogServer.SaveErrorInLogFile(oEx, "statement"); }

        string[] sEvents = File.ReadAllLines(LogFile("Events_"));
        Assert.EndsWith("DESCRIPTION\tCOMMENTS", sEvents[0]);
        Assert.EndsWith("event one\tserver,account", sEvents[1]);

        string[] sErrors = File.ReadAllLines(LogFile(""));
        Assert.EndsWith("DESCRIPTION\tASSEMBLY\tCLASS/MODULE\tMETHOD\tLINE\tSTATEMENT", sErrors[0]);
        // Five columns come before DESCRIPTION and are not checked; LINE is column 9.
        string[] sColumns = sErrors[1].Split('\t');
        Assert.Equal(new[] { "boom", "Generic.Log.Tests", "LogServerTests", "EventAndErrorLinesGoUnderTheirHeaders" },
                     new[] { sColumns[5], sColumns[6], sColumns[7], sColumns[8] });
        Assert.Equal("statement", sColumns[10]);
    }

    [Fact]
    public void EventFilePastItsMaximumIsKeptAsideAndStartedAgain()
    {
        string sLogFolder = Path.GetDirectoryName(LogFile(""));
        foreach (string sFile in Directory.GetFiles(sLogFolder, "Events_*"))
            File.Delete(sFile);

        // One half-megabyte event pushes the file past its limit, so the next save sets it aside
        // as Events_*_*.TSV and starts a new file holding only the header and "after".
        LogServer.SaveEventInLogFile(new string('x', 524288));
        LogServer.SaveEventInLogFile("after");

        Assert.Single(Directory.GetFiles(sLogFolder, "Events_*_*.TSV"));
        string[] sEvents = File.ReadAllLines(LogFile("Events_"));
        Assert.Equal(2, sEvents.Length);
        // The trailing tab is the empty COMMENTS column.
        Assert.EndsWith("after\t", sEvents[1]);
    }

    /// <summary>
    /// A web application's domain, whose name holds the site marker and slashes, logs under the calling assembly's name
    /// </summary>
    [Fact]
    public void WebDomainLogsUnderTheCallingAssemblyName()
    {
        string sLogFolder = Path.GetDirectoryName(LogFile(""));
        // The friendly name is not used; files are expected under Generic.Log.Tests.
        AppDomain oDomain = AppDomain.CreateDomain("/LM/W3SVC/1/ROOT/site-1-1", null, AppDomain.CurrentDomain.SetupInformation);

        oDomain.DoCallBack(SaveWebEventAndError);
        AppDomain.Unload(oDomain);

        Assert.EndsWith("web event\t", File.ReadAllLines(Path.Combine(sLogFolder, "Events_Generic.Log.Tests.TSV")).Last());
        Assert.Contains("\tweb error\t", File.ReadAllLines(Path.Combine(sLogFolder, "Generic.Log.Tests.TSV")).Last());
    }

    private static void SaveWebEventAndError()
    {
        LogServer.SaveEventInLogFile("web event");
        LogServer.SaveErrorInLogFile("web error");
    }

    [Fact]
    public void RemoteEventEndsInTheEventFile()
    {
        LogClient.SaveEventInRemoteLogFile("remote event");

        Assert.EndsWith("remote event\t", File.ReadAllLines(LogFile("Events_")).Last());
    }

    /// <summary>
    /// Mono keeps the machine event log as files in the folder that MONO_EVENTLOG_TYPE=local:FOLDER names
    /// </summary>
    [Fact]
    public void MachineLogEntryIsWritten()
    {
        Assert.StartsWith("local:", Environment.GetEnvironmentVariable("MONO_EVENTLOG_TYPE"));
        string sMessage = "machine entry " + Guid.NewGuid();

        LogServer.SaveInMachineApplicationLog("GenericLogTests", sMessage, EventLogEntryType.Warning, 7);

        // The GUID in the message makes Single find only this run's entry; InstanceId is a long,
        // hence 7L.
        EventLogEntry oEntry = new EventLog("Application").Entries.Cast<EventLogEntry>().Single(o => o.Message == sMessage);
        Assert.Equal(new object[] { "GenericLogTests", EventLogEntryType.Warning, 7L },
                     new object[] { oEntry.Source, oEntry.EntryType, oEntry.InstanceId });
    }
}
