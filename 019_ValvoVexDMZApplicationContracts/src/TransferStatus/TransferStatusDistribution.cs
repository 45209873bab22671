/*
 * Five counters, one per status bucket, each zero until set.
 */
namespace ValvoVex.DMZ.Application.Contracts.TransferStatus;

public class TransferStatusDistribution
{
    public int Active { get; set; }
    public int Stalled { get; set; }
    public int Completed { get; set; }
    public int Failed { get; set; }
    public int LingeringTransfers { get; set; }

}
