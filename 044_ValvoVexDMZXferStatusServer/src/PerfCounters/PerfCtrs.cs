/*
 * Publishes transfer statistics from the status server through Windows performance counters. It
 * uses two categories: a single-instance system-wide one and a multi-instance one with one
 * instance per organization. CreateCounters is a static setup step that redefines both categories,
 * and it must have run before an instance is built, because the constructor opens writable
 * counters by those category and counter names. The constructor reads organization ids from
 * registry subkey names, opens six counters per organization, and hands SyncOrgs to the injected
 * clock so later registry changes add or remove per-org instances. Callers then report starts and
 * ends and overwrite current gauges through the Update methods, which share the org dictionaries
 * with SyncOrgs.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Linq;
using System.Threading;
using ValvoVex.DMZ.Core;
using ValvoVex.DMZ.XferStatusServer.Infrastructure;
using ValvoVex.XferStatusServer.StatusApi;
using Microsoft.Win32;

namespace ValvoVex.DMZ.XferStatusServer.PerfCounters
{
    /// <summary>
    /// Keeps one writable PerformanceCounter per system-wide counter, plus six per-org maps keyed
    /// by org id whose key sets move together: CreateOrgSpecificInstancesForOrg fills all six for
    /// an org and RemoveOrgSpecificInstancesForOrg empties all six.
    /// </summary>
    public class PerfCtrs : IPerfCtrs
    {
        #region Perf counter names

        private readonly ILogger _logger;
        // --------------------------------------------------------------------
        // CT SILO system-wide counters i.e. requests from whole deal
        private const string CTR_CATEGORY_SYSTEM_WIDE = "ValvoVex Transfer";
        /// <summary>
        /// These names are registered with Windows by CreateCounters and looked up again by the
        /// constructor, so changing any of these strings needs CreateCounters to run again before
        /// the constructor can open the renamed counter.
        /// </summary>
        private const string CTR_NAME_CURRENT_TRANSFERS = "Current Transfers";
        private const string CTR_NAME_CURRENT_FTP_TRANSFERS = "Current FTPS Transfers";
        private const string CTR_NAME_CURRENT_SSH_TRANSFERS = "Current SFTP (SSH) Transfers";
        private const string CTR_NAME_CURRENT_HTTPS_TRANSFERS = "Current HTTPS Transfers";
        private const string CTR_NAME_CURRENT_REST_API_TRANSFERS = "Current REST API Transfers";
        private const string CTR_NAME_CURRENT_BYTES_PER_SEC = "Current Combined BytesPerSec";
        private const string CTR_NAME_CURRENT_UPLOAD_BYTES_PER_SEC = "Current Upload BytesPerSec";
        private const string CTR_NAME_CURRENT_DOWNLOAD_BYTES_PER_SEC = "Current Download BytesPerSec";
        private const string CTR_NAME_TOTAL_TRANSFERS_STARTED = "Total Transfers Started";
        private const string CTR_NAME_TOTAL_FAILED_TRANSFERS = "Total Failed Transfers";
        private const string CTR_NAME_TOTAL_SUCCESSFUL_TRANSFERS = "Total Successful Transfers";
        private const string CTR_NAME_TOTAL_UPLOADS_STARTED = "Total Uploads Started";
        private const string CTR_NAME_TOTAL_DOWNLOADS_STARTED = "Total Downloads Started";

        // --------------------------------------------------------------------
        // CT SILO per-Org counters
        private const string CTR_CATEGORY_PER_ORG = "ValvoVex Transfer Organizations";
        /// <summary>
        /// The full instance name is this prefix plus the org id, e.g. org 17 gives "Org_17".
        /// </summary>
        private const string CTR_INSTANCE_PREFIX_PER_ORG = "Org_";  // see GetInstanceName() for the actual instance name

        private const string CTR_NAME_CURRENT_TRANSFERS_THIS_ORG = "Current Transfers - this Org";
        private const string CTR_NAME_CURRENT_BYTES_PER_SEC_THIS_ORG = "Current Bytes Per Sec - this Org";
        private const string CTR_NAME_TOTAL_UPLOADS_THIS_ORG = "Total Uploads - this Org";
        private const string CTR_NAME_TOTAL_DOWNLOADS_THIS_ORG = "Total Downloads - this Org";
        private const string CTR_NAME_CURRENT_UPLOAD_BYTES_PER_SEC_THIS_ORG = "Current Upload Bytes Per Sec - this Org";
        private const string CTR_NAME_CURRENT_DOWNLOAD_BYTES_PER_SEC_THIS_ORG = "Current Download Bytes Per Sec - this Org";
        #endregion

        /// <summary>
        /// Rebuilds both categories from scratch: each is deleted if it exists and then recreated,
        /// so edits to names, counter types or help text here take effect. Exceptions from Create
        /// are caught and only written to Trace, so a failed creation is reported in the trace
        /// output rather than thrown to the caller.
        /// </summary>
        public static void
            CreateCounters()
        {
            bool allOk = false;

            // Delete category first, just in case user has changed the definition.
            if (PerformanceCounterCategory.Exists(CTR_CATEGORY_SYSTEM_WIDE))
                PerformanceCounterCategory.Delete(CTR_CATEGORY_SYSTEM_WIDE);

            // System-wide counters
            CounterCreationDataCollection counters = new CounterCreationDataCollection();

            // Current transfer counts use the 32-bit NumberOfItems32 type, while byte rates and
            // since-reboot totals use NumberOfItems64, giving those larger and ever-growing values
            // 64-bit room.
            counters.Add(new CounterCreationData(CTR_NAME_CURRENT_TRANSFERS, "Number of transfers currently underway",
                PerformanceCounterType.NumberOfItems32));
            counters.Add(new CounterCreationData(CTR_NAME_CURRENT_FTP_TRANSFERS,
                "Number of FTPS transfers currently underway.  Includes unencrypted FTP.",
                PerformanceCounterType.NumberOfItems32));
            counters.Add(new CounterCreationData(CTR_NAME_CURRENT_SSH_TRANSFERS,
                "Number of SFTP (SSH) transfers currently underway", PerformanceCounterType.NumberOfItems32));
            counters.Add(new CounterCreationData(CTR_NAME_CURRENT_HTTPS_TRANSFERS,
                "Number of HTTPS transfers currently underway.  Includes browser-based transfers and ValvoVex Automation transfers, but not REST API transfers.",
                PerformanceCounterType.NumberOfItems32));
            counters.Add(new CounterCreationData(CTR_NAME_CURRENT_REST_API_TRANSFERS,
                "Number of REST API transfers currently underway",
                PerformanceCounterType.NumberOfItems32));
            counters.Add(new CounterCreationData(CTR_NAME_CURRENT_BYTES_PER_SEC,
                "Current bytes/second across all transfers", PerformanceCounterType.NumberOfItems64));
            counters.Add(new CounterCreationData(CTR_NAME_CURRENT_UPLOAD_BYTES_PER_SEC,
                "Current bytes/second across all uploads", PerformanceCounterType.NumberOfItems64));
            counters.Add(new CounterCreationData(CTR_NAME_CURRENT_DOWNLOAD_BYTES_PER_SEC,
                "Current bytes/second across all downloads", PerformanceCounterType.NumberOfItems64));
            counters.Add(new CounterCreationData(CTR_NAME_TOTAL_TRANSFERS_STARTED,
                "Number of transfers started since system reboot", PerformanceCounterType.NumberOfItems64));
            counters.Add(new CounterCreationData(CTR_NAME_TOTAL_FAILED_TRANSFERS,
                "Number of failed transfers since system reboot", PerformanceCounterType.NumberOfItems64));
            counters.Add(new CounterCreationData(CTR_NAME_TOTAL_SUCCESSFUL_TRANSFERS,
                "Number of successful transfers since system reboot", PerformanceCounterType.NumberOfItems64));
            counters.Add(new CounterCreationData(CTR_NAME_TOTAL_UPLOADS_STARTED,
                "Number of uploads started since system reboot", PerformanceCounterType.NumberOfItems64));
            counters.Add(new CounterCreationData(CTR_NAME_TOTAL_DOWNLOADS_STARTED,
                "Number of downloads started since system reboot", PerformanceCounterType.NumberOfItems64));
            string help = "ValvoVex Transfer system-wide statistics";
            PerformanceCounterCategory category =
                new PerformanceCounterCategory(CTR_CATEGORY_SYSTEM_WIDE);
            try
            {
                // SingleInstance gives one set of values for the whole machine, which is why the
                // constructor opens these counters without an instance name.
                PerformanceCounterCategory.Create(CTR_CATEGORY_SYSTEM_WIDE, help,
                    PerformanceCounterCategoryType.SingleInstance,
                    counters);
                Trace.WriteLine("Created MIT system-wide perf counters OK");
            }
            catch (Exception e)
            {
                Trace.WriteLine("Exception creating perfctr category: " + e.Message);
            }

            // Delete category first, just in case user has changed the definition.
            if (PerformanceCounterCategory.Exists(CTR_CATEGORY_PER_ORG))
                PerformanceCounterCategory.Delete(CTR_CATEGORY_PER_ORG);

            // Per-Org counters
            counters = new CounterCreationDataCollection();

            // The same six names are opened per org in CreateOrgSpecificInstancesForOrg; any
            // counter added here needs a matching map and creation line there.
            counters.Add(new CounterCreationData(CTR_NAME_CURRENT_TRANSFERS_THIS_ORG,
                "The number of transfers currently underway in this organization",
                PerformanceCounterType.NumberOfItems32));
            counters.Add(new CounterCreationData(CTR_NAME_CURRENT_BYTES_PER_SEC_THIS_ORG,
                "The aggregate transfer rate, in bytes per second, of all current transfers in this organization",
                PerformanceCounterType.NumberOfItems64));
            counters.Add(new CounterCreationData(CTR_NAME_TOTAL_UPLOADS_THIS_ORG,
                "The number of uploads started in this organization since system reboot",
                PerformanceCounterType.NumberOfItems64));
            counters.Add(new CounterCreationData(CTR_NAME_TOTAL_DOWNLOADS_THIS_ORG,
                "The number of downloads started in this organization since system reboot",
                PerformanceCounterType.NumberOfItems64));
            counters.Add(new CounterCreationData(CTR_NAME_CURRENT_UPLOAD_BYTES_PER_SEC_THIS_ORG,
                "The aggregate transfer rate, in bytes per second, of all current uploads in this organization",
                PerformanceCounterType.NumberOfItems64));
            counters.Add(new CounterCreationData(CTR_NAME_CURRENT_DOWNLOAD_BYTES_PER_SEC_THIS_ORG,
                "The aggregate transfer rate, in bytes per second, of all current downloads in this organization",
                PerformanceCounterType.NumberOfItems64));
            help = "ValvoVex Transfer organization-specific statistics";
            category = new PerformanceCounterCategory(CTR_CATEGORY_SYSTEM_WIDE);
            try
            {
                // MultiInstance lets each organization have its own instance of every counter in
                // this category, distinguished by the Org_ instance name.
                PerformanceCounterCategory.Create(CTR_CATEGORY_PER_ORG, help,
                    PerformanceCounterCategoryType.MultiInstance,
                    counters);
                allOk = true;
                Trace.WriteLine("Created MIT per-org perf counters OK");
            }
            catch (Exception e)
            {
                Trace.WriteLine("Exception creating perfctr category: " + e.Message);
            }

            if (allOk)
                Trace.WriteLine("Created ValvoVex Transfer performance counters OK");
            else
                Trace.WriteLine("Errors creating ValvoVex Transfer performance counters");
        }


        /// <summary>
        /// System-wide counters opened writable in the constructor; the Total counters are only
        /// advanced with Increment, while the Current ones are overwritten through RawValue.
        /// </summary>
        private PerformanceCounter _ctrCurrentTransfers;
        private PerformanceCounter _ctrTotalTransfersStarted;
        private PerformanceCounter _ctrTotalUploadsStarted;
        private PerformanceCounter _ctrTotalDownloadsStarted;
        private PerformanceCounter _ctrTotalFailedTransfers;
        private PerformanceCounter _ctrTotalSuccessfulTransfers;
        private PerformanceCounter _ctrCurrentBytesPerSec; // system counters
        private PerformanceCounter _ctrCurrentUploadBytesPerSec;
        private PerformanceCounter _ctrCurrentDownloadBytesPerSec;
        /// <summary>
        /// Maps each transfer module to its current-transfers counter. Only FTP, SSH, ISAPI and
        /// REST are added, so UpdateCurrentSystemWideXfers throws KeyNotFoundException if it is
        /// handed any other module key.
        /// </summary>
        private ConcurrentDictionary<TransferModuleTypeEnum, PerformanceCounter> _dictCtrsModuleToCurXfers =
            new ConcurrentDictionary<TransferModuleTypeEnum, PerformanceCounter>();

        /// <summary>
        /// Per-org counter maps keyed by org id; all six hold the same keys at any settled moment,
        /// as they are filled and emptied together.
        /// </summary>
        private ConcurrentDictionary<int, PerformanceCounter> _dictCtrsOrgIdToCurXfers =
            new ConcurrentDictionary<int, PerformanceCounter>();

        private ConcurrentDictionary<int, PerformanceCounter> _dictCtrsOrgIdToCurBytesPerSec =
            new ConcurrentDictionary<int, PerformanceCounter>();

        private ConcurrentDictionary<int, PerformanceCounter> _dictCtrsOrgIdToTotalUploads =
            new ConcurrentDictionary<int, PerformanceCounter>();

        private ConcurrentDictionary<int, PerformanceCounter> _dictCtrsOrgIdToTotalDownloads =
            new ConcurrentDictionary<int, PerformanceCounter>();

        private ConcurrentDictionary<int, PerformanceCounter> _dictCtrsOrgIdToCurUploadBytesPerSec =
            new ConcurrentDictionary<int, PerformanceCounter>();

        private ConcurrentDictionary<int, PerformanceCounter> _dictCtrsOrgIdToCurDownloadBytesPerSec =
            new ConcurrentDictionary<int, PerformanceCounter>();
        /// <summary>
        /// Set of org ids currently known; the values are always 0 and carry no data. The per-org
        /// Update methods iterate its keys, and SyncOrgs compares it with the registry.
        /// </summary>
        private ConcurrentDictionary<int, int> _dictOrgs;

        private readonly IClock _clock;
        private ITimer _syncOrgsTimer;

        /// <summary>
        /// 2 * 60 * 1000 = 120000 ms.
        /// </summary>
        protected const int SYNC_ORGS_TIMER_MS = 2 * 60 * 1000;   // 2 minutes

        /// <summary>
        /// Needs CreateCounters to have defined both categories beforehand. The org set and per-org
        /// counters are built before the timer is started, so SyncOrgs never runs against an empty
        /// _dictOrgs at startup.
        /// </summary>
        public PerfCtrs(IClock clock, ILogger logger)
        {
            _clock = clock;
            _logger = logger;
            // system-wide counters
            _ctrCurrentTransfers = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE, CTR_NAME_CURRENT_TRANSFERS, false);
            _ctrTotalTransfersStarted = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE,
                CTR_NAME_TOTAL_TRANSFERS_STARTED, false);
            _ctrTotalUploadsStarted = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE, CTR_NAME_TOTAL_UPLOADS_STARTED,
                false);
            _ctrTotalDownloadsStarted = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE,
                CTR_NAME_TOTAL_DOWNLOADS_STARTED,
                false);
            _ctrTotalSuccessfulTransfers = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE,
                CTR_NAME_TOTAL_SUCCESSFUL_TRANSFERS, false);
            _ctrTotalFailedTransfers = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE,
                CTR_NAME_TOTAL_FAILED_TRANSFERS, false);
            _ctrCurrentBytesPerSec = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE, CTR_NAME_CURRENT_BYTES_PER_SEC,
                false);
            _ctrCurrentUploadBytesPerSec = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE,
                CTR_NAME_CURRENT_UPLOAD_BYTES_PER_SEC, false);
            _ctrCurrentDownloadBytesPerSec = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE,
                CTR_NAME_CURRENT_DOWNLOAD_BYTES_PER_SEC, false);

            _dictCtrsModuleToCurXfers[TransferModuleTypeEnum.FTP] = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE,
                CTR_NAME_CURRENT_FTP_TRANSFERS, false);
            _dictCtrsModuleToCurXfers[TransferModuleTypeEnum.SSH] = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE,
                CTR_NAME_CURRENT_SSH_TRANSFERS, false);
            _dictCtrsModuleToCurXfers[TransferModuleTypeEnum.ISAPI] = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE,
                CTR_NAME_CURRENT_HTTPS_TRANSFERS, false);
            _dictCtrsModuleToCurXfers[TransferModuleTypeEnum.REST] = new PerformanceCounter(CTR_CATEGORY_SYSTEM_WIDE,
                CTR_NAME_CURRENT_REST_API_TRANSFERS, false);

            // Initial registry read; each org found here gets its counters opened right away.
            _dictOrgs = EnumerateOrgs();

            foreach (var orgId in _dictOrgs.Keys)
            {
                CreateOrgSpecificInstancesForOrg(orgId);
            }

            // Hands SyncOrgs to the injected clock with the 120000 ms interval and keeps the
            // returned timer in a field.
            _syncOrgsTimer = _clock.StartTimer(SyncOrgs, SYNC_ORGS_TIMER_MS);
        }

        /// <summary>
        /// Reads the Institutions key under the LocalMachine path built from Constants.SIL_REG_ROOT
        /// by RegUtility.StripMachine, and returns each subkey name parsed as an int org id with a
        /// value of 0. A subkey name that is not an integer makes int.Parse throw. A new dictionary
        /// is built on every call, so callers may remove entries from it freely.
        /// </summary>
        private ConcurrentDictionary<int, int> EnumerateOrgs()
        {
            ConcurrentDictionary<int, int> result = new ConcurrentDictionary<int, int>();

            var InstitutionsPath =
                RegUtility.StripMachine(Constants.SIL_REG_ROOT) + "Institutions";
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(InstitutionsPath))
            {
                foreach (var subKeyName in key.GetSubKeyNames())
                {
                    var orgId = int.Parse(subKeyName);
                    result[orgId] = 0;
                }
            }

            return result;
        }

        /// <summary>
        /// Opens all six per-org counters for one org under the instance name Org_&lt;id&gt;.
        /// Indexer assignment overwrites any counters already stored for that id.
        /// </summary>
        private void CreateOrgSpecificInstancesForOrg(int orgId)
        {
            _dictCtrsOrgIdToCurXfers[orgId] = new PerformanceCounter(CTR_CATEGORY_PER_ORG,
                CTR_NAME_CURRENT_TRANSFERS_THIS_ORG, CTR_INSTANCE_PREFIX_PER_ORG + orgId.ToString(), false);
            _dictCtrsOrgIdToCurBytesPerSec[orgId] = new PerformanceCounter(CTR_CATEGORY_PER_ORG,
                CTR_NAME_CURRENT_BYTES_PER_SEC_THIS_ORG, CTR_INSTANCE_PREFIX_PER_ORG + orgId.ToString(), false);
            _dictCtrsOrgIdToTotalUploads[orgId] = new PerformanceCounter(CTR_CATEGORY_PER_ORG,
                CTR_NAME_TOTAL_UPLOADS_THIS_ORG, CTR_INSTANCE_PREFIX_PER_ORG + orgId.ToString(), false);
            _dictCtrsOrgIdToTotalDownloads[orgId] = new PerformanceCounter(CTR_CATEGORY_PER_ORG,
                CTR_NAME_TOTAL_DOWNLOADS_THIS_ORG, CTR_INSTANCE_PREFIX_PER_ORG + orgId.ToString(), false);
            _dictCtrsOrgIdToCurUploadBytesPerSec[orgId] = new PerformanceCounter(CTR_CATEGORY_PER_ORG,
                CTR_NAME_CURRENT_UPLOAD_BYTES_PER_SEC_THIS_ORG, CTR_INSTANCE_PREFIX_PER_ORG + orgId.ToString(), false);
            _dictCtrsOrgIdToCurDownloadBytesPerSec[orgId] = new PerformanceCounter(CTR_CATEGORY_PER_ORG,
                CTR_NAME_CURRENT_DOWNLOAD_BYTES_PER_SEC_THIS_ORG, CTR_INSTANCE_PREFIX_PER_ORG + orgId.ToString(), false);
        }


        /// <summary>
        /// Deletes the org's instance from the per-org category and then drops the counter from the
        /// map; an org id absent from the map is a no-op.
        /// </summary>
        private void RemoveInstanceForOrg(ConcurrentDictionary<int, PerformanceCounter> dict, int orgId)
        {
            if (dict.ContainsKey(orgId))
            {
                dict[orgId].RemoveInstance();
                PerformanceCounter _;
                dict.TryRemove(orgId, out _);
            }
        }

        /// <summary>
        /// Uses _dictCtrsOrgIdToCurXfers as the marker for the whole org, since all six maps are
        /// filled together. It leaves _dictOrgs alone; SyncOrgs removes the id there afterwards.
        /// </summary>
        private void RemoveOrgSpecificInstancesForOrg(int orgId)
        {
            if (_dictCtrsOrgIdToCurXfers.ContainsKey(orgId))
            {
                RemoveInstanceForOrg(_dictCtrsOrgIdToCurXfers, orgId);
                RemoveInstanceForOrg(_dictCtrsOrgIdToCurBytesPerSec, orgId);
                RemoveInstanceForOrg(_dictCtrsOrgIdToTotalUploads, orgId);
                RemoveInstanceForOrg(_dictCtrsOrgIdToTotalDownloads, orgId);
                RemoveInstanceForOrg(_dictCtrsOrgIdToCurUploadBytesPerSec, orgId);
                RemoveInstanceForOrg(_dictCtrsOrgIdToCurDownloadBytesPerSec, orgId);
            }
        }

        /// <summary>
        /// Creates counters for an org that is not yet known and adds the id to _dictOrgs, so the
        /// per-org Update methods start writing its values.
        /// </summary>
        private void EnsureInstancesExistForOrg(int orgId)
        {
            if (!_dictCtrsOrgIdToCurXfers.ContainsKey(orgId))
            {
                // org must be new since we started; create it
                _dictOrgs[orgId] = 0;
                CreateOrgSpecificInstancesForOrg(orgId);
            }
        }

        /// <summary>
        /// Periodically we need to look through the registry and add or remove org-specific perfctr instances
        /// </summary>
        private void SyncOrgs()
        {
            // Add new instances for new orgs
            var regExtantOrgs = EnumerateOrgs();
            // First pass drops ids already in _dictOrgs, leaving only orgs new to the registry.
            // Keys is taken as a snapshot before the loop, so TryRemove inside it does not disturb
            // the enumeration.
            foreach (var key in regExtantOrgs.Keys)
            {
                if (_dictOrgs.ContainsKey(key))
                    regExtantOrgs.TryRemove(key, out _); // delete entry, since we already know about it
            }

            // Every id still left is new, and EnsureInstancesExistForOrg both opens its counters
            // and records it in _dictOrgs.
            foreach (var key in regExtantOrgs.Keys)
            {
                _logger.Info($"Noticed new org {key}; creating counter instances for it");
                EnsureInstancesExistForOrg(key);
            }

            // Remove counter instances that no longer apply
            var voldOrgs = new ConcurrentDictionary<int, int>(_dictOrgs);
            // Second pass compares a copy of _dictOrgs, which now includes the orgs just added,
            // with a fresh registry read, and drops from the copy every id still in the registry.
            // Example: _dictOrgs {1, 2, 5} and registry {1, 5} leave the copy as {2}, so only org
            // 2's instances are removed.
            var vcurrentOrgs = EnumerateOrgs();
            foreach (var key in voldOrgs.Keys)
            {
                if (vcurrentOrgs.ContainsKey(key))
                    voldOrgs.TryRemove(key, out _);
            }

            // For those instances remaining in the copy of _dictOrgs, we need to remove counter instances
            foreach (var key in voldOrgs.Keys)
            {
                // Counters are removed before the id leaves _dictOrgs, so the org is still listed
                // while its instances are being deleted.
                _logger.Info($"Noticed old org {key}; removing counter instances for it");
                RemoveOrgSpecificInstancesForOrg(key);
                _dictOrgs.TryRemove(key, out _);
            }
        }

        //
        // ----------- start of publically-accessible methods
        //

        public void RegisterXferStart(XferStatusDto status)
        {
            // Ensures counters exist for the org first, so a transfer from an org added to the
            // registry since the last SyncOrgs still reaches its per-org totals. Every start
            // increments Total Transfers Started; a direction that is neither Upload nor Download
            // touches only that total.
            EnsureInstancesExistForOrg(status.OrgId);

            _ctrTotalTransfersStarted.Increment();
            if (status.Direction == TransferDirectionEnum.Upload)
            {
                _ctrTotalUploadsStarted.Increment();
                if (_dictCtrsOrgIdToTotalUploads.ContainsKey(status.OrgId))
                    _dictCtrsOrgIdToTotalUploads[status.OrgId].Increment();
            }
            else if (status.Direction == TransferDirectionEnum.Download)
            {
                _ctrTotalDownloadsStarted.Increment();
                if (_dictCtrsOrgIdToTotalDownloads.ContainsKey(status.OrgId))
                    _dictCtrsOrgIdToTotalDownloads[status.OrgId].Increment();
            }
        }

        /// <summary>
        /// Call this when an xfer has ended, successfully or not. 
        /// </summary>
        /// <param name="errorCode"></param>
        public void RegisterXferEnd(int errorCode)
        {
            // An errorCode of 0 counts as success; any other value, including a negative one,
            // counts as a failure.
            if (errorCode == 0)
                _ctrTotalSuccessfulTransfers.Increment();
            else
                _ctrTotalFailedTransfers.Increment();
        }

        /// <summary>
        /// The values are absolute readings supplied by the caller, not deltas, and each call
        /// replaces the previous reading.
        /// </summary>
        public void UpdateSystemWideCurrentBytesPerSec(long curBytesPerSec, long uploadBytesPerSec,
            long downloadBytesPerSec)
        {
            _ctrCurrentBytesPerSec.RawValue = curBytesPerSec;
            _ctrCurrentUploadBytesPerSec.RawValue = uploadBytesPerSec;
            _ctrCurrentDownloadBytesPerSec.RawValue = downloadBytesPerSec;
        }

        /// <summary>
        /// Walks the known orgs rather than the input maps. A known org missing from an input map
        /// is reset to 0, and an input entry for an org not in _dictOrgs is ignored. Example: with
        /// _dictOrgs {1, 2} and bytes {1: 500, 9: 70}, org 1 reads 500, org 2 reads 0, and org 9 is
        /// skipped.
        /// </summary>
        public void UpdatePerOrgCurrentBytesPerSec(Dictionary<int, long> dictPerOrgBytesPerSec,
            Dictionary<int, long> dictPerOrgUploadBytesPerSec, Dictionary<int, long> dictPerOrgDownloadBytesPerSec)
        {
            foreach (var orgId in _dictOrgs.Keys)
            {
                if (dictPerOrgBytesPerSec.ContainsKey(orgId))
                    _dictCtrsOrgIdToCurBytesPerSec[orgId].RawValue = dictPerOrgBytesPerSec[orgId];
                else
                	_dictCtrsOrgIdToCurBytesPerSec[orgId].RawValue = 0;
                if (dictPerOrgUploadBytesPerSec.ContainsKey(orgId))
                    _dictCtrsOrgIdToCurUploadBytesPerSec[orgId].RawValue = dictPerOrgUploadBytesPerSec[orgId];
                else
                	_dictCtrsOrgIdToCurUploadBytesPerSec[orgId].RawValue = 0;
                if (dictPerOrgDownloadBytesPerSec.ContainsKey(orgId))
                    _dictCtrsOrgIdToCurDownloadBytesPerSec[orgId].RawValue = dictPerOrgDownloadBytesPerSec[orgId];
                else
                	_dictCtrsOrgIdToCurDownloadBytesPerSec[orgId].RawValue = 0;
            }
        }

        /// <summary>
        /// Sets the total, then only the module counters listed in dictModuleToCount; a module left
        /// out keeps its previous value and is not reset to 0.
        /// </summary>
        public void UpdateCurrentSystemWideXfers(long curSystemWideXfers,
            Dictionary<TransferModuleTypeEnum, long> dictModuleToCount)
        {
            _ctrCurrentTransfers.RawValue = curSystemWideXfers;
            foreach (var module in dictModuleToCount.Keys)
                _dictCtrsModuleToCurXfers[module].RawValue = dictModuleToCount[module];
        }

        /// <summary>
        /// Same rule as the per-org byte rates: a known org absent from the input is set to 0, and
        /// ids not in _dictOrgs are ignored.
        /// </summary>
        public void UpdatePerOrgCurrentXfers(Dictionary<int, long> dictPerOrgCurrentXfers)
        {
            foreach (var orgId in _dictOrgs.Keys)
            {
                if (dictPerOrgCurrentXfers.ContainsKey(orgId))
                    _dictCtrsOrgIdToCurXfers[orgId].RawValue = dictPerOrgCurrentXfers[orgId];
                else
                	_dictCtrsOrgIdToCurXfers[orgId].RawValue = 0;
            }
        }
    }
}
