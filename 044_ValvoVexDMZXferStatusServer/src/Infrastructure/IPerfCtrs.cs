/*
 * Contract for publishing transfer performance counters: starts and ends are registered one at a
 * time, while throughput and active-transfer counts are pushed as system-wide totals and per-org
 * dictionaries with int keys, throughput also split into upload and download.
 */
using System.Collections.Generic;
using ValvoVex.XferStatusServer.StatusApi;

namespace ValvoVex.DMZ.XferStatusServer.Infrastructure
{
    public interface IPerfCtrs
    {
        void RegisterXferStart(XferStatusDto status);

        void RegisterXferEnd(int errorCode);

        void UpdateSystemWideCurrentBytesPerSec(long curBytesPerSec, long uploadBytesPerSec, long downloadBytesPerSec);

        void UpdatePerOrgCurrentBytesPerSec(Dictionary<int, long> dictPerOrgBytesPerSec, Dictionary<int, long> dictPerOrgUploadBytesPerSec, Dictionary<int, long> dictPerOrgDownloadBytesPerSec);

        void UpdateCurrentSystemWideXfers(long curSystemWideXfers, Dictionary<TransferModuleTypeEnum, long> dictModuleToCount);

        void UpdatePerOrgCurrentXfers(Dictionary<int, long> dictPerOrgCurrentXfers);
    }
}
