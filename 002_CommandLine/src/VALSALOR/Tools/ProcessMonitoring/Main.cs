/*
 * Runs a console process monitor. Run parses the arguments case-insensitively into
 * CommandlineArguments and builds MonitoringSettings from them. It can tail a text file, then runs
 * a ProcessMonitor whose events go to the static handlers below, which print progress and update
 * the window title through one shared ConsoleTitle. The file tail starts before the monitor runs
 * and is stopped and disposed after Run returns; only then are results printed and optionally
 * saved. With no arguments or a failed parse, usage text is printed instead, and any exception is
 * reduced to its source and message.
 */
using System;
using CommandLine;
using System.Linq;
using System.Text;
using System.Reflection;
using System.Diagnostics;
using VALSALOR.Tools.ProcessMonitoring.AbortConditionMonitoring;
using VALSALOR.Tools.ProcessMonitoring.ProcessLocation;
using VALSALOR.Tools.ProcessMonitoring.Configuration;
using VALSALOR.Tools.ProcessMonitoring.Results;
using VALSALOR.Tools.ProcessMonitoring;

namespace VALSALOR.Tools.ProcessMonitoring
{
  public class Main
  {
    /// <summary>
    /// Shared by Run and the process-location handlers; every property assignment on it immediately
    /// rewrites the console window title.
    /// </summary>
    readonly static ConsoleTitle consoleTitle_obj = new ConsoleTitle();

    #region class helper
    private class intClass
    {
      public int value;
      public intClass(int value)
      {
        this.value = value;
      }
    }
    #endregion


    #region console title working
    /// <summary>
    /// Holds three optional title parts; each setter stores its value and then calls Update, so the
    /// title always reflects the latest assignment.
    /// </summary>
    class ConsoleTitle
    {
      string TitleExtension_lp;
      public string TitleExtension
      {
        get
        {
          return TitleExtension_lp;
        }
        set
        {
          TitleExtension_lp = value;
          Update();
        }
      }


      string TitlePrefix_lp;

      public string TitlePrefix
      {
        get
        {
          return TitlePrefix_lp;
        }
        set
        {
          TitlePrefix_lp = value;
          Update();
        }
      }


      string Status_lp;

      public string Status
      {
        get
        {
          return Status_lp;
        }
        set
        {
          Status_lp = value;
          Update();
        }
      }

      /// <summary>
      /// Rebuilds the whole title from scratch, skipping empty parts together with their
      /// separators. For example, prefix "Job1", no extension and status "searching for running
      /// Process" give "Job1 - ProcessMonitor - searching for running Process  -  Keys: ...".
      /// </summary>
      public void Update()
      {
        StringBuilder sb = new StringBuilder("");

        if (!string.IsNullOrEmpty(TitlePrefix))
        {
          sb.Append(TitlePrefix).Append(" - ");
        }
        sb.Append("ProcessMonitor");
        if (!string.IsNullOrEmpty(TitleExtension))
        {
          sb.Append(" - ").Append(TitleExtension);
        }
        if (!string.IsNullOrEmpty(Status))
        {
          sb.Append(" - ").Append(Status);
        }
        // The key hint is always appended and matches the keys handled in
        // ProcessMonitorProcessMonitoringLoop.
        sb.Append("  -  Keys: [i] = Info; [q] = Quit; [Ctrl-k] = KillProcess");
        Console.Title = sb.ToString();
      }
    }
    #endregion

    #region public Main
    [STAThread()]
    public static void Run(string[] args)
    {
      CommandlineArguments cmdlineArgs = new VALSALOR.Tools.ProcessMonitoring.CommandlineArguments();
      // Starts false so that an empty args array skips parsing and falls through to the usage
      // output.
      bool cmdlArgsParsingSucceeded = false;
      try
      {
        if (args.Length > 0)
        {
          CommandLineParserSettings cpSettings = new CommandLineParserSettings();
          cpSettings.CaseSensitive = false;
          cpSettings.MutuallyExclusive = true;

          CommandLineParser cmdParser = new CommandLine.CommandLineParser(cpSettings);
          // Returns false both when parsing or rule checks fail and when a help option is found,
          // so either case leads to the usage branch below.
          cmdlArgsParsingSucceeded = cmdParser.ParseArguments(args, cmdlineArgs);
        }
        if (cmdlArgsParsingSucceeded)
        {
          #region build monitoring setting from commandline arguments
          MonitoringSettings monSettings = ConfigurationFactory.BuildConfiguration(cmdlineArgs);
          #endregion

          #region some console title preparations
          // Each assignment triggers ConsoleTitle.Update, so the title is rebuilt twice here.
          consoleTitle_obj.TitleExtension = cmdlineArgs.titleExtension;
          consoleTitle_obj.TitlePrefix = cmdlineArgs.titlePrefix;
          #endregion

          #region start tailing file if configured
          IFileMonitor fileMonitor = null;
          // Tailing happens only when a path was given; the handler is subscribed before
          // StartMonitoring so the first events are printed too.
          if (!string.IsNullOrEmpty(cmdlineArgs.tailTextFile))
          {
            fileMonitor = new FileMonitor(cmdlineArgs.tailTextFile);
            fileMonitor.FileMonitoringEvent += FileMonitoringEventHandler;
            fileMonitor.StartMonitoring(false, cmdlineArgs.tailForceSeconds);
          }
          #endregion

          #region prepare process monitor
          // All handlers are attached before pMonitor.Run, so searching and located events during
          // startup reach the console and title.
          IProcessMonitor pMonitor = new ProcessMonitor();
          pMonitor.SearchingForProcess += ProcessMonitorSearchingForProcess;
          pMonitor.ProcessLocated += ProcessMonitorProcessLocated;
          pMonitor.AbortConditionMonitorTriggered += ProcessMonitorAbortConditionMonitorTriggered;
          pMonitor.ProcessMonitoringStarted += ProcessMonitorProcessMonitoringStarted;
          pMonitor.ProcessMonitoringLoop += ProcessMonitorProcessMonitoringLoop;
          pMonitor.KillingProcess += ProcessMonitorKillingProcess;
          #endregion

          #region start monitoring
          // The results returned here are used for the summary and the optional results file
          // below.
          ProcessMonitoringResults monitoringResults = pMonitor.Run(monSettings);
          #endregion

          #region stop tailing
          // The tail is stopped, unsubscribed and disposed before the summary is printed, so
          // tailed lines no longer arrive once the results are written.
          if (fileMonitor != null)
          {
            fileMonitor.StopMonitoring();
            fileMonitor.FileMonitoringEvent -= FileMonitoringEventHandler;
            fileMonitor.Dispose();
            fileMonitor = null;
          }
          #endregion

          #region results output
          Console.WriteLine();
          Console.WriteLine("Monitoring results:");
          Console.WriteLine(" - EndType..........: " + monitoringResults.EndType);
          Console.WriteLine(" - TerminationReason: " + monitoringResults.TerminateReason);
          Console.WriteLine();

          if (!string.IsNullOrEmpty(cmdlineArgs.saveResultsTo))
          {
            // A relative saveResultsTo is resolved against the executing assembly's directory, not
            // the working directory; a rooted path stays as given, since Path.Combine returns a
            // rooted second argument unchanged.
            string filePath = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location), cmdlineArgs.saveResultsTo);
            monitoringResults.ToFile(filePath);
          }
          #endregion

          #region exit wait
          // Waits up to the given number of seconds, polling every 10 ms. For example, 5 sets end
          // to start plus 5 s, and any key press ends the wait early; zero or a negative value
          // skips the wait.
          if (cmdlineArgs.waitForReturnOnExitSeconds > 0)
          {
            Console.WriteLine("ProcessMonitor will exit in {0} seconds. Press any key to exit now.", cmdlineArgs.waitForReturnOnExitSeconds);
            DateTime start = DateTime.Now;
            DateTime end = start.AddSeconds(cmdlineArgs.waitForReturnOnExitSeconds);
            do
            {
              // The key is only detected, not read, so it stays in the console input buffer.
              if (Console.KeyAvailable) break;
              System.Threading.Thread.Sleep(10);
            } while (DateTime.Compare(DateTime.Now, end) <= 0);
          }
          #endregion
        }
        else
        {
          // Console.WindowWidth can throw when there is no console window, for example with
          // redirected output; 80 columns is the fallback used for wrapping usage text.
          int windowWidth = 80;
          try
          { windowWidth = Console.WindowWidth; }
          catch (Exception ex)
          {
            windowWidth = 80;
            ex = null;
          }
          Console.Write(cmdlineArgs.GetUsage(windowWidth));
          Console.WriteLine();
        }
      }
      catch (Exception ex)
      {
        // Exceptions are reported and not rethrown, so Run returns normally even after a failure.
        Console.WriteLine("ex.Source.: {0}", ex.Source);
        Console.WriteLine("ex.Message: {0}", ex.Message);
      }
    }

    #region fileMonitoring event handling
    /// <summary>
    /// Saves the foreground colour and restores it after the switch so one event's colour does not
    /// carry over to later output. Each new tailed line is prefixed with "::", and event kinds not
    /// listed here print nothing.
    /// </summary>
    private static void FileMonitoringEventHandler(object sender, FileMonitoringEventArgs e)
    {
      ConsoleColor prevConsoleColor = Console.ForegroundColor;
      switch (e.EventKind)
      {
        case FileMonitoringEventKind.WaitingForFile:
          Console.ForegroundColor = ConsoleColor.DarkCyan;
          Console.WriteLine("Waiting for {0} to be monitored", e.FilePath);
          break;
        case FileMonitoringEventKind.WaitingForFileCanceled:
          Console.ForegroundColor = ConsoleColor.DarkCyan;
          Console.WriteLine("Canceled waiting for {0} to be monitored", e.FilePath);
          break;
        case FileMonitoringEventKind.MonitoringStarted:
          Console.ForegroundColor = ConsoleColor.DarkCyan;
          Console.WriteLine("Started tail monitoring of {0}", e.FilePath);
          break;
        case FileMonitoringEventKind.NewContent:
          Console.ForegroundColor = ConsoleColor.Cyan;
          foreach (var content in e.AddedLines)
          {
            Console.Write("::");
            Console.WriteLine(content);
          }
          break;
        case FileMonitoringEventKind.Failure:
          Console.ForegroundColor = ConsoleColor.Red;
          Console.WriteLine("{0}: {1}", System.IO.Path.GetFileName(e.FilePath), e.FailureMessage);
          break;
        case FileMonitoringEventKind.MonitoringStopped:
          Console.ForegroundColor = ConsoleColor.DarkCyan;
          Console.WriteLine("Ended tail monitoring of {0}", e.FilePath);
          break;
      }
      Console.ForegroundColor = prevConsoleColor;
    }
    #endregion
    #region processMonitor event handling
    private static void ProcessMonitorProcessMonitoringStarted(object sender, ProcessMonitoringStartedEventArgs e)
    {
      PrintMonitoringInformations(sender);
    }
    /// <summary>
    /// Casts the sender to IProcessMonitor, so it works for both the started and the loop events as
    /// long as the monitor raises them with itself as sender.
    /// </summary>
    private static void PrintMonitoringInformations(object processMonitorObject)
    {
      IProcessMonitor processMonitor = (IProcessMonitor)processMonitorObject;
      Console.WriteLine();
      Console.WriteLine(" i Keys: [i] = Info; [q] = Quit; [Ctrl-k] = KillProcess");
      Console.WriteLine("   Monitoring: Process {0} (ID {1})", processMonitor.MonitoredProcessInfo.ProcessName, processMonitor.MonitoredProcessInfo.Id);
      Console.WriteLine("               with the following conditions:");
      foreach (String conditionInfo in processMonitor.MonitorConditionsInfo)
      {
        Console.WriteLine("   " + conditionInfo);
      }
      Console.WriteLine();
    }
    private static void ProcessMonitorProcessMonitoringLoop(object sender, ProcessMonitoringLoopEventArgs e)
    {
      if (Console.KeyAvailable)
      {
        ConsoleKeyInfo keyInfo = Console.ReadKey(true);
        if (keyInfo.Key == ConsoleKey.I)
        {
          PrintMonitoringInformations(sender);
        }
        if (keyInfo.Key == ConsoleKey.Q)
        {
          e.CancelMonitoring = true;
          Console.WriteLine("requesting monitoring cancel");
        }
        // Modifiers must equal Control exactly, so Ctrl+Shift+K does not request a kill.
        if (keyInfo.Key == ConsoleKey.K && keyInfo.Modifiers == ConsoleModifiers.Control)
        {
          e.KillMonitoredProcess = true;
          Console.WriteLine("requesting process killing");
        }
      }
    }
    /// <summary>
    /// Builds one line per trigger, for example " + Name: with condition [Cond] is met (TRUE)" when
    /// the condition is met, or " - Name: with condition [Cond] was reset (false)" when it is
    /// reset.
    /// </summary>
    private static void ProcessMonitorAbortConditionMonitorTriggered(object sender, AbortConditionMonitorTriggeredEventArgs e)
    {
      StringBuilder triggerMessage = new StringBuilder();
      if (e.ConditionIsMet)
      {
        triggerMessage.Append(" + ");
      }
      else
      {
        triggerMessage.Append(" - ");
      }
      triggerMessage.Append(string.Format("{0}: with condition [{1}]", e.SourceFriendlyName, e.SourceMonitoringConditions));
      if (e.ConditionIsMet)
      {
        triggerMessage.Append(" is met (TRUE)");
      }
      else
      {
        triggerMessage.Append(" was reset (false)");
      }
      Console.WriteLine(triggerMessage.ToString());
    }
    /// <summary>
    /// For a simulated kill that includes child processes this prints " ! simulate killing Process
    /// 42/app including children now !".
    /// </summary>
    private static void ProcessMonitorKillingProcess(object sender, KillingProcessEventArgs e)
    {
      StringBuilder sb = new StringBuilder("");
      if (e.SimulateKilling)
      { sb.Append("simulate "); }
      sb.Append(string.Format("killing Process {0}/{1}", e.Process.Id, e.Process.ProcessName));
      if (e.IncludingChildProcesses)
      { sb.Append(" including children"); }
      Console.WriteLine(" ! " + sb.ToString() + " now !");
    }
    #endregion
    #region processLocation event handling
    /// <summary>
    /// A WaitTime of TimeSpan.MinValue marks a search for an already running process; any other
    /// value is a wait window whose seconds are shown in both the title and the console line.
    /// </summary>
    public static void ProcessMonitorSearchingForProcess(object sender, SearchingForProcessEventArgs e)
    {
      consoleTitle_obj.Status = e.WaitTime == System.TimeSpan.MinValue ? "searching for running Process" : string.Format("waiting for Process [{0} Sec.]", e.WaitTime.TotalSeconds);
      if (e.WaitTime == System.TimeSpan.MinValue)
      {
        Console.WriteLine("...searching for running process...");
      }
      else
      {
        Console.WriteLine(string.Format("...searching for upcoming process within {0} seconds...", e.WaitTime.TotalSeconds));
      }
    }
    /// <summary>
    /// Switches the title status to the located process name and ID, which stays until another
    /// status is assigned.
    /// </summary>
    public static void ProcessMonitorProcessLocated(object sender, ProcessLocatedEventArgs e)
    {
      consoleTitle_obj.Status = string.Format("monitoring Process [{0}] with [ID={1}]", e.LocatedProcess.ProcessName, e.LocatedProcess.Id);
      Console.WriteLine("   located Process [{0}] with ID [{1}]", e.LocatedProcess.ProcessName, e.LocatedProcess.Id);
    }
    #endregion
    #endregion



    /// <summary>
    /// Builds a fresh CommandlineArguments, so the usage text comes from an unparsed instance,
    /// without running any monitoring.
    /// </summary>
    public static string GetUsageText(int maximumDisplayWidth)
    {
      CommandlineArguments cmdlineArgs = new CommandlineArguments();
      return cmdlineArgs.GetUsage(maximumDisplayWidth);
    }

  }
}
