/*
 * Persistence contract for web farm transfer state, keyed by node number: a node sets up its farm
 * state, manages historical record ids, writes its live and historical lists, and reads the farm's
 * lists.
 */
using System;
using System.Collections.Generic;
using ValvoVex.XferStatusServer.StatusApi;

namespace ValvoVex.DMZ.XferStatusServer.Contracts
{
    public interface IXferStatusDao
    {
        bool InitWebFarmState(int node);
        long InsertNewHistRecord(int node);
        long GetCurrentHistRecordId(int node);
        bool DeleteOldHistRecords(int node);
        bool UpdateWebFarmState(int node, long histRecordId, ICollection<XferStatusDto> liveXferStatusData, ICollection<XferStatusDto> historicalXferStatusData);
        bool UpdateHistRecord(long histRecordId, ICollection<XferStatusDto> historicalXferStatusData);
        IList<XferStatusDto> GetWebFarmLiveXfers(int localNodeId);
        IList<XferStatusDto> GetWebFarmHistXfers(int localNodeId, DateTime? startDate);
    }
}
