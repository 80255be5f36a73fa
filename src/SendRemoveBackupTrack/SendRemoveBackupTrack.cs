/*
 * Copies, removes and resynchronises backup track ".Bin" files between this till and other till
 * records read from the IRC table, each job on its own below-normal-priority thread. A caller
 * builds an instance with the application folder, a track file name and an optional single
 * terminal number, then calls one Start method. The thread runs the matching private worker, which
 * takes one static lock, walks the IRC rows, and opens a fresh cTCPClient2 connection to each row
 * that is an IP-type, online terminal on this till's VLan and is not this till. Resync sends all
 * tracks from the master or pulls them onto a non-master.
 */
using System;
using System.Threading;
using System.IO;
using System.Collections;
using EposDatabase;

namespace EposComms
{
    /// <summary>
    /// One instance holds one job's settings, and those settings cannot be changed after
    /// construction, so the same instance can be started more than once.
    /// </summary>
    public class SendRemoveBackupTrack
    {
        /// <summary>
        /// Used as a plain string prefix, such as m_szAppPath + @"TrackMaster\", so it must already
        /// end with a directory separator or every built path is wrong.
        /// </summary>
        private string m_szAppPath;
        /// <summary>
        /// Bare track file name with no folder or extension; ".Bin" is appended and the name is
        /// placed under TrackMaster or BackupToSend.
        /// </summary>
        private readonly string m_szFile;
        /// <summary>
        /// A value above zero limits the IRC query to that one EcrNo, and zero or less means every
        /// row. In ReSync it also turns off the non-master pull and makes a master skip the job
        /// when it equals its own number.
        /// </summary>
        private readonly long m_iOnlyForEcrNo;

        /// <summary>
        /// Static, so it is shared by every instance: at most one remove, send or resync job runs
        /// at a time in the process, and later threads wait here.
        /// </summary>
        private static readonly object m_BackupSendLock = new object();

        private void RemoveBackupTrack()
        {
            lock (m_BackupSendLock)
            {
                try
                {
                    var oIRC = new cIRCFile();
                    var oEcrRec = new cECRRec();
                    // With no global terminal record, nothing is done and nothing is logged.
                    if (cGlobal.gblThisEcr is not null)
                    {
                        cTCPClient2 oComms;
                        var szFilter = string.Empty;

                        // For example, a value of 7 gives the query "Select * From IRC WHERE
                        // EcrNo=7".
                        if (m_iOnlyForEcrNo > 0L)
                        {
                            szFilter = " WHERE EcrNo=" + m_iOnlyForEcrNo;
                        }

                        try
                        {
                            if (oIRC.Open("Select * From IRC" + szFilter, true))
                            {
                                while (!oIRC.EOF)
                                {
                                    oEcrRec.InitFromIRCDatabase(oIRC);
                                    // A target must pass all four tests; the EcrNo test keeps the
                                    // till from sending to itself.
                                    if (oEcrRec.Platform == cECRRec.eNumPlatform.IPType && oEcrRec.VLan == cGlobal.gblThisEcr.VLan && oEcrRec.OnLine && oEcrRec.EcrNo != cGlobal.gblThisEcr.EcrNo)
                                    {
                                        // A new client is made for each target, so one target's
                                        // connection state never carries over to the next.
                                        oComms = new cTCPClient2(m_szAppPath, cGlobal.gblThisEcr);
                                        try
                                        {
                                            // A refused connection is skipped silently, and the
                                            // loop moves on to the next row.
                                            if (oComms.Connect(oEcrRec, 16000))
                                            {
                                                oComms.RemoveBackupTrack(m_szFile);
                                            }
                                        }
                                        finally
                                        {
                                            // Disconnect is called whether Connect succeeded, failed or threw.
                                            oComms.Disconnect();
                                        }
                                        oComms = null;
                                    }

                                    // The advance sits outside the if, so skipped rows still move
                                    // the cursor and the loop ends at EOF.
                                    oIRC.MoveNext();
                                }
                            }
                        }
                        finally
                        {
                            // The recordset is closed even when a send throws.
                            oIRC.Close();
                        }
                    }
                }
                catch (Exception ex)
                {
                    // One exception ends the whole pass, so the targets after the failing row are
                    // not contacted, and only the message text is logged.
                    cLog.Log(m_szAppPath, cLog.eLogType.EposComms, "RemoveBackupTrack failed: " + ex.Message);
                }
            }
        }


        private void SendBackupTrack()
        {
            lock (m_BackupSendLock)
            {
                try
                {
                    // The live file in TrackMaster is first copied to BackupToSend under the same
                    // name; if the source is missing or the copy returns false, nothing is sent
                    // and nothing is logged. With file "T1", TrackMaster\T1.Bin is copied to
                    // BackupToSend\T1.Bin.
                    if (File.Exists(m_szAppPath + @"TrackMaster\" + m_szFile + ".Bin") && cUtilities.CopyFile(m_szAppPath + @"TrackMaster\" + m_szFile + ".Bin", m_szAppPath + @"BackupToSend\" + m_szFile + ".Bin"))
                    {
                        var szBkpTrackFile = m_szAppPath + @"BackupToSend\" + m_szFile + ".Bin";
                        var oIRC = new cIRCFile();
                        var oEcrRec = new cECRRec();

                        // The staged copy is checked again before any target is contacted.
                        if (cGlobal.gblThisEcr is not null && File.Exists(szBkpTrackFile))
                        {
                            cTCPClient2 oComms;
                            var szFilter = string.Empty;
                            if (m_iOnlyForEcrNo > 0L)
                            {
                                szFilter = " WHERE EcrNo=" + m_iOnlyForEcrNo;
                            }

                            // The staged file is deleted only after this block finishes normally.
                            // If a throw reaches the outer catch, the file stays in BackupToSend
                            // until the next ReSync clears that folder.
                            try
                            {
                                if (oIRC.Open("Select * From IRC" + szFilter, true))
                                {
                                    while (!oIRC.EOF)
                                    {
                                        oEcrRec.InitFromIRCDatabase(oIRC);
                                        // These are the same target rules as in RemoveBackupTrack,
                                        // checked against the global terminal record.
                                        if (oEcrRec.Platform == cECRRec.eNumPlatform.IPType && oEcrRec.VLan == cGlobal.gblThisEcr.VLan && oEcrRec.OnLine && oEcrRec.EcrNo != cGlobal.gblThisEcr.EcrNo)
                                        {
                                            oComms = new cTCPClient2(m_szAppPath, cGlobal.gblThisEcr);
                                            try
                                            {
                                                if (oComms.Connect(oEcrRec, 16000))
                                                {
                                                    // Only the file name is passed on. The staged copy
                                                    // stays in place until every matching row has been
                                                    // tried.
                                                    oComms.SendBackupTrack(m_szFile);
                                                }
                                            }
                                            finally
                                            {
                                                oComms.Disconnect();
                                            }
                                            oComms = null;
                                        }

                                        // The cursor is advanced for every row, whether it was a
                                        // target or not.
                                        oIRC.MoveNext();
                                    }
                                }
                            }
                            finally
                            {
                                oIRC.Close();
                            }

                            // CleanUp
                            cUtilities.DeleteFile(szBkpTrackFile);
                        }
                    }
                }
                catch (Exception ex)
                {
                    cLog.Log(m_szAppPath, cLog.eLogType.EposComms, "SendBackupTrack failed: " + ex.Message);
                }
            }
        }


        private void ReSync()
        {
            lock (m_BackupSendLock)
            {
                try
                {
                    // This till's record is loaded from the local terminal config table, not taken
                    // from the global record. If the table fails to open or is empty, ThisEcr
                    // stays null and the whole resync does nothing.
                    cECRRec ThisEcr = null;
                    var ok = true;
                    var oTheConfig = new cTerminalConfig();

                    if (oTheConfig.Open("Select * From " + oTheConfig.TableName, true) && !oTheConfig.EOF)
                    {
                        oTheConfig.LoadEcrRec(m_szAppPath, ref ThisEcr);
                    }

                    // The config recordset is closed whether or not it opened or returned a row.
                    oTheConfig.Close();
                    if (ThisEcr is not null)
                    {
                        // A resync aimed at this till's own number is turned into a no-op.
                        if (m_iOnlyForEcrNo > 0L && m_iOnlyForEcrNo == ThisEcr.EcrNo)
                        {
                            ok = false;
                        }

                        // Once past this check, the BackupToSend folder is emptied before either
                        // branch runs, which also clears any copies left by an earlier send that
                        // failed.
                        if (ok)
                        {
                            //              (1)   Delete all this EPOS terminal's backup TrackMaster bin files created here in “.\BackupToSend”:
                            cUtilities.DeleteFilesFromFolder(m_szAppPath + @"BackupToSend", "*.Bin");

                            var oIRC = new cIRCFile();
                            var oEcrRec = new cECRRec();
                            cTCPClient2 oComms;
                            var oTrackMaster = new cTrackingMaster();

                            // A master pushes its tracks out to the others; any other till pulls
                            // the master's tracks in.
                            if (ThisEcr.IsMaster)
                            {
                                //              (2)   In the Master EPOS, create and Re-create (i.e. replace) backup copies of all ".Bin" files stored in "..\TrackMaster" on the Master. 
                                // *           The Master EPOS handles the TrackMaster system and the Service station states for ALL tills.
                                // *           The EPOS server that generates each unique TrackMaster track (e.g. EPOS Manual, EPOS Swipe, “Petrol”, and “PayPoint”) is the Server that stores the Bin file for each track.

                                var oTrackingMasterList = new ArrayList();
                                // Only rows that are neither backups nor local tracks are
                                // collected.
                                if (oTrackMaster.Open("Select * From TrackingMaster Where IsBackup = 0 AND LocalTrack = 0", true))
                                {
                                    while (!oTrackMaster.EOF)
                                    {
                                        var szFileName = oTrackMaster.StringValue("TrackFileName");
                                        // Rows with an empty file name are skipped, because they
                                        // would produce the path ".Bin".
                                        if (szFileName.Length > 0)
                                        {
                                            var szBkpTrackFile = m_szAppPath + @"BackupToSend\" + szFileName + ".Bin";
                                            if (File.Exists(m_szAppPath + @"TrackMaster\" + szFileName + ".Bin") && cUtilities.CopyFile(m_szAppPath + @"TrackMaster\" + szFileName + ".Bin", szBkpTrackFile))
                                            {
                                                // The list holds only names whose copy succeeded, so
                                                // the send loop and the clean-up loop both work on
                                                // exactly the staged files.
                                                oTrackingMasterList.Add(szFileName);
                                            }
                                        }

                                        oTrackMaster.MoveNext();
                                    }
                                }

                                // The cursor is closed before any network work starts.
                                oTrackMaster.Close();

                                //              (3) AND (4)   Send one*, or all, backup TrackMaster bin files to the other EPOS terminals
                                // *           The time taken to send 200 could exceed the 10-second comms timeout between Espos in a busy 10-pump garage!
                                // *           If sent, the time per transfer will be about 250ms on 10Mbps (200ms on 100Mbps).
                                // *           200 transfers = 50 seconds which could be too long.
                                // *           Therefore, it's recommended that only one backup track file is sent from the Master EPOS to other EPOS Terminals immediately after it is created.
                                // *           A full resync to get all the backup TrackMaster “.Bin” files, which have been missed by each Terminal, is better triggered separately, and the EPOS only sends the next Backup track to be created with the "StartSendBackupTrack" procedure. Full resync is never automatically triggered.
                                if (oTrackingMasterList.Count > 0)
                                {
                                    // This builds the same optional EcrNo filter as the other
                                    // workers, in conditional-expression form.
                                    var szFilter = m_iOnlyForEcrNo > 0L ? " WHERE EcrNo=" + m_iOnlyForEcrNo : string.Empty;
                                    try
                                    {
                                        if (oIRC.Open("Select * From IRC" + szFilter, true))
                                        {
                                            while (!oIRC.EOF)
                                            {
                                                oEcrRec.InitFromIRCDatabase(oIRC);
                                                // Targets are matched against the record loaded from
                                                // config, not the global one.
                                                if (oEcrRec.Platform == cECRRec.eNumPlatform.IPType && oEcrRec.VLan == ThisEcr.VLan && oEcrRec.OnLine && oEcrRec.EcrNo != ThisEcr.EcrNo)
                                                {
                                                    oComms = new cTCPClient2(m_szAppPath, ThisEcr);
                                                    try
                                                    {
                                                        // Short-circuit order matters: the
                                                        // RemoveAllBackupTracks job is only requested after
                                                        // a successful connect. Files are sent only if that
                                                        // request reports Success, so a target that fails
                                                        // the removal receives nothing instead of a mix of
                                                        // old and new files.
                                                        if (oComms.Connect(oEcrRec, 16000) && oComms.InitJob(cTCPServer2.IRCJobTypes.RemoveAllBackupTracks, string.Empty, 30).Status == cTCPServer2.IRCStatuses.Success)
                                                        {
                                                            // Every staged file goes over the one connection
                                                            // before it is closed.
                                                            foreach (string szBkpTrackFileName in oTrackingMasterList)
                                                            {
                                                                var szBkpTrackPath = m_szAppPath + @"BackupToSend\" + szBkpTrackFileName + ".Bin";
                                                                // A staged file that has gone missing is skipped
                                                                // rather than sent.
                                                                if (File.Exists(szBkpTrackPath))
                                                                {
                                                                    oComms.SendBackupTrack(szBkpTrackFileName);
                                                                }
                                                            }
                                                        }
                                                    }
                                                    finally
                                                    {
                                                        // Each target is disconnected before the next one,
                                                        // so only one connection is open at a time.
                                                        oComms.Disconnect();
                                                    }
                                                    oComms = null;
                                                }

                                                oIRC.MoveNext();
                                            }
                                        }
                                    }
                                    finally
                                    {
                                        oIRC.Close();
                                    }
                                    // *           5. CleanUp
                                    // *            For each backup TrackMaster bin file, delete it from the Master EPOS after all EPOS Terminals have been sent a copy

                                    foreach (string szBkpTrackFileName in oTrackingMasterList)
                                    {
                                        // Staged copies are removed only after every target has
                                        // been tried, because each target needs the same files.
                                        // This step is skipped if anything above threw.
                                        var szBkpTrackPath = m_szAppPath + @"BackupToSend\" + szBkpTrackFileName + ".Bin";
                                        cUtilities.DeleteFile(szBkpTrackPath);
                                    }
                                }
                            }
                            else
                            {
                                // The pull only happens in a full resync. When a single terminal
                                // number is given, a non-master does nothing.
                                if (m_iOnlyForEcrNo < 1L)
                                {
                                    // Only 1 master, so only 1 Resync needs to happen.
                                    var bResynced = false;
                                    try
                                    {
                                        // Several rows may be flagged as master, so the loop below
                                        // takes the first one that passes the target tests.
                                        if (oIRC.Open("Select * From IRC Where IsMaster=1", true))
                                        {
                                            // Just in case we only find an offline Master:
                                            while (!oIRC.EOF)
                                            {
                                                // After one successful pull, the later rows are
                                                // still walked but ignored.
                                                if (!bResynced)
                                                {
                                                    oEcrRec.InitFromIRCDatabase(oIRC);
                                                    // A master that is offline, on another VLan or not
                                                    // IP-type is skipped, and the next master row is
                                                    // tried.
                                                    if (oEcrRec.Platform == cECRRec.eNumPlatform.IPType && oEcrRec.VLan == ThisEcr.VLan && oEcrRec.OnLine && oEcrRec.EcrNo != ThisEcr.EcrNo)
                                                    {
                                                        oComms = new cTCPClient2(m_szAppPath, ThisEcr);
                                                        try
                                                        {
                                                            // Local backups are deleted only after the master
                                                            // has accepted the connection, so an unreachable
                                                            // master leaves the existing backups in place.
                                                            if (oComms.Connect(oEcrRec, 16000))
                                                            {
                                                                // (1) Delete all backup tracks
                                                                oTrackMaster.DeleteBackupTracks(m_szAppPath);
                                                                // (2) Resync
                                                                var objcol = oComms.GetMasterTracksList();
                                                                // If the master returns no list, the backups have
                                                                // already been deleted and the till is still marked
                                                                // as resynced, so it ends with no backups.
                                                                if (objcol is not null)
                                                                {
                                                                    foreach (cTrackMasterRec oTrackMasterRec in objcol)
                                                                    {
                                                                        // Null entries in the returned collection are
                                                                        // skipped rather than dereferenced.
                                                                        if (oTrackMasterRec is null)
                                                                        {
                                                                            continue;
                                                                        }

                                                                        // The file name comes from the master, so the full
                                                                        // path is checked below before anything is written.
                                                                        var szBackupTrackPath = m_szAppPath + @"TrackMasterBackup\" + oTrackMasterRec.m_szFileName + ".Bin";
                                                                        // The containment check runs first, so a name that
                                                                        // leaves the folder is never downloaded. For
                                                                        // example, the name "..\x" resolves to
                                                                        // AppPath\x.Bin, which does not start with
                                                                        // AppPath\TrackMasterBackup\ and is therefore
                                                                        // rejected.
                                                                        if (IsInsideFolder(m_szAppPath + @"TrackMasterBackup\", szBackupTrackPath) && oComms.GetMasterTrackFile(oTrackMasterRec.m_szFileName, szBackupTrackPath))
                                                                        {
                                                                            // A backup track is registered only when its file
                                                                            // was downloaded successfully.
                                                                            oTrackMaster.AddBackupTrack(szBackupTrackPath);
                                                                        }
                                                                    }
                                                                }

                                                                // The till counts as resynced once connected, even
                                                                // if no file came over.
                                                                bResynced = true;
                                                            }
                                                        }
                                                        finally
                                                        {
                                                            // The connection is closed even if the download loop
                                                            // throws; the exception then reaches the outer catch
                                                            // and is logged.
                                                            oComms.Disconnect();
                                                        }
                                                    }
                                                }

                                                oIRC.MoveNext();
                                            }
                                        }
                                    }
                                    finally
                                    {
                                        oIRC.Close();
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    // A resync stopped here may have left this till's backups deleted or half sent.
                    cLog.Log(m_szAppPath, cLog.eLogType.EposComms, "ReSync failed: " + ex.Message);
                }
            }
        }


        /// <summary>
        /// Returns true only when szPath, after "..", "." and relative parts are resolved against
        /// the current directory, lies inside szFolder.
        /// </summary>
        private static bool IsInsideFolder(string szFolder, string szPath)
        {
            var szBase = Path.GetFullPath(szFolder);
            // A trailing separator is forced so that a sibling such as "TrackMasterBackupOld" does
            // not pass the prefix test as if it were inside "TrackMasterBackup".
            if (!szBase.EndsWith(Path.DirectorySeparatorChar.ToString()))
            {
                szBase += Path.DirectorySeparatorChar;
            }

            // The comparison ignores case, which matches how Windows paths are compared.
            return Path.GetFullPath(szPath).StartsWith(szBase, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Returns at once, with the copy-and-send work running on a new thread. A new thread is
        /// foreground by default, so the process waits for it to finish before exiting.
        /// </summary>
        public void StartSendBackupTrack()
        {
            var oTask = new Thread(SendBackupTrack)
            {
                Name = "StartSendBackupTrack",
                Priority = ThreadPriority.BelowNormal
            };

            try
            {
                // A failure to start the thread is swallowed, so the caller is never told that the
                // job did not run.
                oTask.Start();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Starts a full or single-terminal resync on its own thread; it waits on the shared lock
        /// if another job is already running.
        /// </summary>
        public void StartResync()
        {
            var oTask = new Thread(ReSync)
            {
                Name = "StartResync",
                Priority = ThreadPriority.BelowNormal
            };

            try
            {
                oTask.Start();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// Starts the removal of m_szFile from the matching terminals on its own thread; a start
        /// failure is ignored, as in the other starters.
        /// </summary>
        public void StartRemoveBackupTrack()
        {
            var oTask = new Thread(RemoveBackupTrack)
            {
                Name = "StartRemoveBackupTrack",
                Priority = ThreadPriority.BelowNormal
            };

            try
            {
                oTask.Start();
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// The arguments are stored as given without validation; szAppPath needs its trailing
        /// separator, and iOnlyForEcr is set to zero or less to mean all terminals.
        /// </summary>
        public SendRemoveBackupTrack(string szAppPath, string szFile, long iOnlyForEcr)
        {
            m_szAppPath = szAppPath;
            m_szFile = szFile;
            m_iOnlyForEcrNo = iOnlyForEcr;
        }
    }
}
