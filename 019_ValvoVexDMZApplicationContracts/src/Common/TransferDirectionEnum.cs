/*
 * Two-value enum naming a transfer's direction: Upload is 0 and Download is 1.
 */
namespace ValvoVex.DMZ.Application.Contracts.Common
{
    public enum TransferDirectionEnum
    {
        Upload,
        Download
    }
}
