/*
 * Tails one text file and reports newly appended lines, plus status messages, through
 * FileMonitoringEvent. StartMonitoring turns a wildcard mask into the newest matching file. If
 * that file exists, it reads it and watches it with a FileSystemWatcher and an optional polling
 * timer. If it does not exist yet, it watches the folder and restarts itself once a matching file
 * is created. Change events and timer ticks both go through the locked TailFileChanges, which
 * keeps LastReadPosition and a decoder between reads. Deletion, renaming, non-overflow watcher
 * errors and a wait timeout all end in StopMonitoring.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Linq;
using System.Text;
using System.Threading;
using System.Threading.Tasks;

namespace VALSALOR.Tools.ProcessMonitoring
{
	public class FileMonitor : IFileMonitor
	{
		// it is a common and good idea to have the logger instantiated as a static member of each class
		protected static readonly NLog.Logger log = NLog.LogManager.GetCurrentClassLogger();
		/// <summary>
		/// Full path of the file to tail; the file name may hold * or ?. It is replaced by a
		/// concrete path once a matching file is resolved or created.
		/// </summary>
		private string _FileSearchMask_DPNE;
		private string FileSearchMask_DPNE
		{
			get
			{
				return _FileSearchMask_DPNE;
			}

			set
			{
				_FileSearchMask_DPNE = value;
			}
		}
		/// <summary>
		/// -1 means wait for the file without limit; any other value starts a timeout task while
		/// waiting.
		/// </summary>
		private int _FileWaitSearchTime_sec;
		private int FileWaitSearchTime_sec
		{
			get
			{
				return _FileWaitSearchTime_sec;
			}

			set
			{
				_FileWaitSearchTime_sec = value;
			}
		}
		private System.IO.FileSystemWatcher FileWatcher;
		private System.IO.FileSystemWatcher FileWaitWatcher;
		/// <summary>
		/// Byte offset of the next unread byte. It is set to the file length when not tailing from
		/// the start, so only text added later is reported.
		/// </summary>
		private long LastReadPosition;
		// Keeps the bytes of a character that a read split, so the next read completes it.
		private System.Text.Decoder TailDecoder;
		/// <summary>
		/// Kept so the restart after file creation uses the caller's interval; 0 or less means no
		/// timer.
		/// </summary>
		private int TailForceTime_ms = 5000;
		/// <summary>
		/// Re-reads the file at a fixed interval, so appended text is reported even when no Changed
		/// event arrives.
		/// </summary>
		private System.Timers.Timer ForceTailTimer;
		/// <summary>
		/// Set by FileCreatedHandler and polled by the timeout task to end its wait.
		/// </summary>
		private bool _fileFound;
		private bool fileFound
		{
			get
			{
				return _fileFound;
			}

			set
			{
				_fileFound = value;
			}
		}
		private bool _StopProcessMonitoring;
		public bool StopProcessMonitoring {
			get {
				return _StopProcessMonitoring;
			}
			set {
				_StopProcessMonitoring = value;
			}
		}
		private string _TCServerID;
		public string TCServerID {
			get {
				return _TCServerID;
			}
			set {
				_TCServerID = value;
			}
		}
		private bool _UseCMMStopMethod;
		private bool UseCMMStopMethod {
			get {
				return _UseCMMStopMethod;
			}
			set {
				_UseCMMStopMethod = value;
			}
		}

		private bool _KillTCServerProcessOnEnd;
		private bool KillTCServerProcessOnEnd {
			get {
				return _KillTCServerProcessOnEnd;
			}
			set {
				_KillTCServerProcessOnEnd = value;
			}
		}


		public FileMonitor(string FileSearchMask_DPNE_p, bool UseCMMStopMethod_p, bool KillTCServerProcessOnEnd_p)
		{
			// -1 until StartMonitoring supplies the real wait time.
			FileWaitSearchTime_sec = -1;
			fileFound = false;
			StopProcessMonitoring = false;
			TCServerID = "";

			FileSearchMask_DPNE = FileSearchMask_DPNE_p;
			UseCMMStopMethod = UseCMMStopMethod_p;
			KillTCServerProcessOnEnd = KillTCServerProcessOnEnd_p;
		}

		public void StartMonitoring(bool tailFromBeginning = false, int tailForceMilliseconds = 5000, int fileWaitSearchTime_sec_p = -1, DateTime processToMonitorStartTime_p = default (DateTime)) {
			FileWaitSearchTime_sec = fileWaitSearchTime_sec_p;
			TailForceTime_ms = tailForceMilliseconds;
			
			if (string.IsNullOrEmpty(FileSearchMask_DPNE))
			{
				FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(FileSearchMask_DPNE, "Cannot monitor file, FilePath property is null or empty."));
			}
			else
			{
				// Search via wildcards for the most recent matching file:
				if (ContainsWildcards(FileSearchMask_DPNE) && WildcardFileExists(FileSearchMask_DPNE))
				{
					FileSearchMask_DPNE = GetFirstMatchingFile(FileSearchMask_DPNE, processToMonitorStartTime_p);
				}

				// A mask that still holds wildcards never exists as a file, so it also leads to
				// waiting.
				if (System.IO.File.Exists(FileSearchMask_DPNE) == false)
				{
					FileWaitWatcherAddHandel();
				}
				else {
					// Normal processing when file exists already -----------------------------------
					var fi = new System.IO.FileInfo(FileSearchMask_DPNE);

					// Reading from the start happens before the watcher exists. LastReadPosition
					// is still 0 here because the wait path never sets it.
					if (tailFromBeginning)
						TailFileChanges();
					else
						LastReadPosition = fi.Length;

					// The watcher filters on the exact file name, so other files in the folder
					// raise no events.
					this.FileWatcher = new System.IO.FileSystemWatcher(fi.DirectoryName, fi.Name);
					FileWatcher.Changed += FileChangedHandler;
					FileWatcher.Deleted += FileDeletedHandler;
					FileWatcher.Renamed += FileRenamedHandler;
					FileWatcher.Error += FileErrorHandler;
					FileWatcher.EnableRaisingEvents = true;
					// For example, 5000 forces a read every 5 seconds; AutoReset repeats it until
					// stopped.
					if (tailForceMilliseconds > 0)
					{
						ForceTailTimer = new System.Timers.Timer(tailForceMilliseconds);
						ForceTailTimer.Elapsed += ForceTailTimerElapsedHandler;
						ForceTailTimer.AutoReset = true;
						ForceTailTimer.Start();
					}

					FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(FileSearchMask_DPNE, FileMonitoringEventKind.AddedHandler));
				}
			}

		}

		/// <summary>
		/// Watches the mask's folder for new files. A mask such as C:\logs\.\app*.log also watches
		/// subfolders.
		/// </summary>
		private void FileWaitWatcherAddHandel()
		{
			// File Yet Doesn't exits.. Waiting for file to be created...
			var watchdir = System.IO.Path.GetDirectoryName(FileSearchMask_DPNE);


			FileWaitWatcher = new System.IO.FileSystemWatcher(watchdir);
			FileWaitWatcher.IncludeSubdirectories = FilePaths.ContainsSubdirPattern(FileSearchMask_DPNE);
			FileWaitWatcher.Created += new System.IO.FileSystemEventHandler(FileCreatedHandler);
			FileWaitWatcher.Error += FileErrorHandler;
			FileWaitWatcher.EnableRaisingEvents = true;

			// The timeout task checks every 100 ms. With 30 seconds it gives up 30 s after
			// starting unless fileFound turned true first.
			if (FileWaitSearchTime_sec != -1) { 
				FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(FileSearchMask_DPNE, FileWaitSearchTime_sec));
				Task.Run(() => {
					DateTime stopWaitingTime = DateTime.Now.AddSeconds(FileWaitSearchTime_sec);
					do
					{
						if (fileFound)
							break;
						if (DateTime.Compare(DateTime.Now, stopWaitingTime) > 0)
						{
							FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(
								FileSearchMask_DPNE,
								"File was not found within " + FileWaitSearchTime_sec.ToString() + " seconds!"));

							// StopMonitoring disposes the wait watcher, so later creations are
							// ignored.
							StopMonitoring();

							StopProcessMonitoring = true;

							break;
						}

						Thread.Sleep(100);
					}
					while (true);
				});
			} else {
				FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(FileSearchMask_DPNE, FileMonitoringEventKind.WaitingForFile));
			}
		}

		private void FileCreatedHandler(object sender, System.IO.FileSystemEventArgs e)
		{
			// Created fires for any file in the watched folder, so the name is compared with the
			// mask here. Both branches compare file names only and are case-sensitive.
			if (ContainsWildcards(System.IO.Path.GetFileName(FileSearchMask_DPNE)))
			{
				// Wildcard names are matched with Visual Basic Like semantics, case-sensitively
				// because of CompareMethod.Binary. Only the file name is matched, also for a file
				// created in a subfolder.
				fileFound = LikeOperator.LikeString(System.IO.Path.GetFileName(e.Name), System.IO.Path.GetFileName(FileSearchMask_DPNE), CompareMethod.Binary);
			}
			else
			{
				fileFound = Operators.CompareString(System.IO.Path.GetFileName(e.Name), System.IO.Path.GetFileName(FileSearchMask_DPNE), false) == 0;
			}

			if (fileFound)
			{
				// The created file's full path replaces the mask, so the restart below opens a
				// concrete file.
				FileSearchMask_DPNE = e.FullPath;
				FileWaitWatcher.EnableRaisingEvents = false;
				FileWaitWatcher.Error -= FileErrorHandler;
				FileWaitWatcher.Created -= FileCreatedHandler;
				FileWaitWatcher.Dispose();
				FileWaitWatcher = null;

				// Restarting with tailFromBeginning true reports everything already written to the
				// newly created file, with the caller's timer interval.
				StartMonitoring(tailFromBeginning: true, tailForceMilliseconds: TailForceTime_ms);
			}
		}
		/// <summary>
		/// Each resource is null-checked, so this can run whichever branch StartMonitoring took.
		/// </summary>
		public void StopMonitoring()
		{
			if (FileWaitWatcher != null)
			{
				FileWaitWatcher.EnableRaisingEvents = false;
				FileWaitWatcher.Created -= FileCreatedHandler;
				FileWaitWatcher.Dispose();
				FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(FileSearchMask_DPNE, FileMonitoringEventKind.RemovedFileWaitWatcher));
			}

			if (FileWatcher != null)
			{
				FileWatcher.EnableRaisingEvents = false;
				FileWatcher.Changed -= FileChangedHandler;
				FileWatcher.Deleted -= FileDeletedHandler;
				FileWatcher.Renamed -= FileRenamedHandler;
				FileWatcher.Error -= FileErrorHandler;
				FileWatcher.Dispose();
				FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(FileSearchMask_DPNE, FileMonitoringEventKind.RemovedFileWatcher));
			}

			if (ForceTailTimer != null)
			{
				ForceTailTimer.Enabled = false;
				ForceTailTimer.Elapsed -= ForceTailTimerElapsedHandler;
				ForceTailTimer.Dispose();
			}
		}

		public static bool ContainsWildcards(string path)
		{
			// The non-short-circuit | checks both characters; a wildcard anywhere in the path
			// counts, including the folder part.
			return path.Contains(@"*") | path.Contains(@"?");
		}

		/// <summary>
		/// Search in directory for Teamcenter log file with asterisk: "tc_rac_startup*.log"
		/// </summary>
		public static string GetFirstMatchingFile(string File_DPNE_p, DateTime processToMonitorStartTime_p = default (DateTime))
		{
			// Returns the newest file by LastWriteTime that matches the mask's file name. If a
			// start time later than Tools_cls.ProcessMonitorStartTime is given, that file is
			// returned only if written after it. In every other case the mask comes back
			// unchanged.
			var d = System.IO.Path.GetDirectoryName(File_DPNE_p);
			var filterfilename = System.IO.Path.GetFileName(File_DPNE_p);
			try
			{
				if(System.IO.Directory.Exists(d))
				{
					// Get File by  LastWriteTime
					var files = new System.IO.DirectoryInfo(d).GetFiles(filterfilename, FilePaths.ContainsSubdirPattern(File_DPNE_p)
						? System.IO.SearchOption.AllDirectories
						: System.IO.SearchOption.TopDirectoryOnly);
					var filesByLastWriteTime = files.OrderByDescending(x => x.LastWriteTime);
					if (filesByLastWriteTime != null && filesByLastWriteTime.Count() > 0)
					{
						// Example: the monitored process started at 10:00 and the newest file was
						// last written at 09:55. Nothing is returned here, so the mask itself is
						// returned below.
						if (System.DateTime.Compare(processToMonitorStartTime_p, DateTime.MinValue) != 0
							&& Tools_cls.ProcessMonitorStartTime < processToMonitorStartTime_p)
						{
							if (processToMonitorStartTime_p < filesByLastWriteTime.ElementAtOrDefault(0).LastWriteTime)
							{
								return filesByLastWriteTime.ElementAtOrDefault(0).FullName;
							}
						}
						else
						{
							return filesByLastWriteTime.ElementAtOrDefault(0).FullName;
						}
					}
				}
			}
			catch (Exception ex)
			{
				// Search errors are logged only, and the caller gets the unchanged mask.
				log.Warn(ex, "Cannot search for files matching {0}: {1}", File_DPNE_p, ex.Message);
			}
			// if ex(6).log doesn't exist... take ex.log
			return File_DPNE_p;
		}

		/// <summary>
		/// Uses no start time, so any existing match makes this true.
		/// </summary>
		public static bool WildcardFileExists(string path)
		{
			return System.IO.File.Exists(GetFirstMatchingFile(path));
		}

		/// <summary>
		/// The timer thread and the watcher's event thread can both read at once. The lock keeps
		/// LastReadPosition and TailDecoder consistent between them.
		/// </summary>
		private readonly object tailFileChangesLock = new object();
		private void TailFileChanges()
		{
			lock (tailFileChangesLock)
				TailFileChangesImplementation();
		}

		private void TailFileChangesImplementation()
		{
			var sb = new System.Text.StringBuilder();
			try
			{
				using (System.IO.FileStream fs = System.IO.File.Open(FileSearchMask_DPNE, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite))
				{
					// A file shorter than what was already read has been rolled over and is read
					// again from its start.
					if (fs.Length < LastReadPosition)
					{
						LastReadPosition = 0;
						// Dropping the decoder also drops any partial character kept from the old
						// content.
						TailDecoder = null;
					}
					if (fs.Length > LastReadPosition)
					{
						// The encoding is detected on every read, but it only takes effect when a
						// new decoder is created, that is after a reset.
						var encoding = DetectFileEncoding(fs);
						if (TailDecoder == null)
							TailDecoder = encoding.GetDecoder();
						int bytesRead;
						// read max 10k bytes at a time.
						var buffer = new byte[10 * 1024];
						// Room also for the up to 4 bytes the decoder may keep from the read before.
						var chars = new char[encoding.GetMaxCharCount(buffer.Length + 4)];
						// The decoder keeps a multi-byte character split across two reads or
						// chunks until its last bytes are read.
						fs.Seek(LastReadPosition, System.IO.SeekOrigin.Begin);
						// Loops while a full 10240-byte buffer was read. Example: 25,000 new bytes
						// are read as 10240, 10240 and 4520.
						do
						{
							bytesRead = fs.Read(buffer, 0, buffer.Length);
							LastReadPosition += bytesRead;
							sb.Append(chars, 0, TailDecoder.GetChars(buffer, 0, bytesRead, chars, 0));
						}
						while (bytesRead == buffer.Length);
					}
				}

				// Line endings are normalised so that splitting on \n gives one entry per line.
				// Example: "a\r\nb\r\n" becomes "a\nb", giving ["a","b"].
				sb.Replace("\r\n", "\n");
				sb.Replace('\r', '\n');
				if (sb.Length > 0)
				{
					if (sb[sb.Length - 1] == '\n')
						sb.Length -= 1;
					// Text after the last line break is reported as its own entry, and the rest of
					// that line comes in the next event.
					string[] FileContent = sb.ToString().Split('\n');


					// Teamcenter specific integration isn't present, so it's only workable with logfile...
					if (KillTCServerProcessOnEnd == true && string.IsNullOrEmpty(TCServerID) == true)
					{
						foreach (var t in FileContent)
						{
							if (t.ToUpper().StartsWith("Teamcenter Integration: The connect string is".ToUpper()) && t.ToUpper().Contains(" tctp://".ToUpper()))
							{
								TCServerID = t.Substring(t.ToUpper().IndexOf(" tctp://".ToUpper()) + 8).Trim();
							}
						}
					}
					// An event is raised only when new text was read.
					FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(FileSearchMask_DPNE, FileContent));


				}
			}
			catch (System.IO.IOException ex)
			{
				// Read errors are reported as messages; watching and the timer continue.
				FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(FileSearchMask_DPNE, "An IO Exception occoured: " + ex.Message));
			}
			catch (Exception ex)
			{
				FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(FileSearchMask_DPNE, "An error occoured: " + ex.Message));
			}
		}
		/// <summary>
		/// Reads the first four bytes to recognise a byte-order mark and returns UTF-8 when none
		/// matches. The FF FE 00 00 test must come before the FF FE test, since the latter is its
		/// prefix.
		/// </summary>
		private System.Text.Encoding DetectFileEncoding(System.IO.FileStream fs)
		{
			var buffer = new byte[4];
			fs.Read(buffer, 0, 4);
			if (buffer[0] == 0x2b && buffer[1] == 0x2f && buffer[2] == 0x76)
			{
				return System.Text.Encoding.UTF7;
			}
			else if (buffer[0] == 0xef && buffer[1] == 0xbb && buffer[2] == 0xbf)
			{
				return System.Text.Encoding.UTF8;
			}
			else if (buffer[0] == 0xff && buffer[1] == 0xfe && buffer[2] == 0 && buffer[3] == 0)
			{
				// little endian UTF-32
				return System.Text.Encoding.UTF32;
			}
			else if (buffer[0] == 0xff && buffer[1] == 0xfe)
			{
				// little endian 
				return System.Text.Encoding.Unicode;
			}
			else if (buffer[0] == 0xfe && buffer[1] == 0xff)
			{
				// big endian 
				return System.Text.Encoding.BigEndianUnicode;
			}
			else if (buffer[0] == 0 && buffer[1] == 0 && buffer[2] == 0xfe && buffer[3] == 0xff)
			{
				// big endian 
				return new System.Text.UTF32Encoding(true, true);
			}
			else
			{
				return System.Text.Encoding.UTF8;
			}
		}

		/// <summary>
		/// Raised from watcher, timer and timeout-task threads, not only from the caller's thread.
		/// </summary>
		public event IFileMonitor.FileMonitoringEventEventHandler FileMonitoringEvent;

		/// <summary>
		/// Runs on a thread-pool thread at each interval.
		/// </summary>
		private void ForceTailTimerElapsedHandler(object sender, System.Timers.ElapsedEventArgs e)
		{
			TailFileChanges();
		}

		/// <summary>
		/// Stopping and restarting the timer resets its countdown, so the next forced read comes a
		/// full interval after this change-driven read.
		/// </summary>
		private void FileChangedHandler(object sender, System.IO.FileSystemEventArgs e)
		{
			// Stop Elapsed Event
			if (ForceTailTimer != null)
			{
				ForceTailTimer.Stop();
			}

			// Read File
			TailFileChanges();
			
			// Restart Elapsed Event
			if (ForceTailTimer != null)
			{
				ForceTailTimer.Start();
			}
		}

		/// <summary>
		/// Monitoring always stops here; the public flag is set only when UseCMMStopMethod was
		/// chosen.
		/// </summary>
		private void FileDeletedHandler(object sender, System.IO.FileSystemEventArgs e)
		{
			FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(FileSearchMask_DPNE, "The file was deleted."));

			StopMonitoring();

			if (UseCMMStopMethod == true)
			{
				// We want to exit the thread or Kill thread...
				StopProcessMonitoring = true;
			}
		}

		private void FileRenamedHandler(object sender, System.IO.RenamedEventArgs e)
		{
			FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(FileSearchMask_DPNE, "The file was renamed."));

			StopMonitoring();
		}

		private void FileErrorHandler(object sender, System.IO.ErrorEventArgs e)
		{
			System.Exception exception = e.GetException();
			// On buffer overflow the watcher keeps running, and the timer still picks up the
			// missed text.
			if (exception != null && exception.GetType() == typeof(System.IO.InternalBufferOverflowException))
			{
				log.Warn("Skipping InternalBufferOverflowException ({0}) because this is irrelevant for the file monitoring functionality.", exception.Message);
				// Nothing serious.
			}
			else
			{
				string exceptionMessage;
				if(exception != null)
				{
					exceptionMessage = exception.Message;
				} else
				{
					exceptionMessage = "No exception object available.";
				}
				FileMonitoringEvent?.Invoke(this, new FileMonitoringEventArgs(FileSearchMask_DPNE, "An error occoured: " + exceptionMessage));

				StopMonitoring();
			}
		}

		private bool disposedValue;
		/// <summary>
		/// StopMonitoring runs only on the first call with disposing true; disposedValue is set
		/// even when disposing is false.
		/// </summary>
		protected virtual void Dispose(bool disposing)
		{
			if (disposedValue == false)
			{
				if (disposing)
				{
					StopMonitoring();
				}
			}

			disposedValue = true;
		}

		public void Dispose()
		{
			Dispose(true);
			System.GC.SuppressFinalize(this);
		}
	}

	public static class FilePaths
	{
		public static bool ContainsSubdirPattern(string path_p)
		{
			// A \.\ segment in a mask means matching files are also searched in subfolders.
			return path_p.Contains(@"\.\");
		}
	}

}
