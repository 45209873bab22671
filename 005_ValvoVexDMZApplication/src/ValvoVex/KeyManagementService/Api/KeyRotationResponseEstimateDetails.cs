/*
 * Holds the figures of a key-rotation estimate and reads and writes them with the Thrift protocol
 * as fields 1 to 5 of one struct. All five fields are required: Read throws TProtocolException
 * with INVALID_DATA when any of them is absent or arrives with the wrong wire type. Unlike the
 * response wrapper, this class keeps no presence flags, so Write always sends every field, zeros
 * included. KeyRotationResponse calls Read and Write on it as its optional field 3.
 */
using System.Text;
using Thrift.Protocol;

namespace ValvoVex.KeyManagementService.Api
{
    [global::System.Serializable]
    public class KeyRotationResponseEstimateDetails : TBase
    {
        /// <summary>
        /// The start time and the byte total are 64-bit on the wire (I64), and the other three
        /// fields are 32-bit (I32).
        /// </summary>
        public long TimeStarted { get; set; }

        public int EstimatedSeconds { get; set; }

        public int TotalEncryptedFiles { get; set; }

        public long TotalEncryptedFileBytes { get; set; }

        public int TotalEncryptedDatabaseFields { get; set; }

        /// <summary>
        /// Leaves every field at zero. Because Write has no presence check, serializing an unfilled
        /// instance sends five zeros.
        /// </summary>
        public KeyRotationResponseEstimateDetails()
        {
        }

        /// <summary>
        /// The argument order matches field ids 1 to 5.
        /// </summary>
        public KeyRotationResponseEstimateDetails(long timeStarted, int estimatedSeconds, int totalEncryptedFiles, long totalEncryptedFileBytes, int totalEncryptedDatabaseFields) : this()
        {
            TimeStarted = timeStarted;
            EstimatedSeconds = estimatedSeconds;
            TotalEncryptedFiles = totalEncryptedFiles;
            TotalEncryptedFileBytes = totalEncryptedFileBytes;
            TotalEncryptedDatabaseFields = totalEncryptedDatabaseFields;
        }

        public void Read(TProtocol iprot)
        {
            // Depth counting brackets the read, so the count stays balanced even when a missing
            // field throws further down.
            iprot.IncrementRecursionDepth();
            try
            {
                // There is one local flag per required field, and all five start false on every
                // call. Values from an earlier Read stay in the properties, but they do not count
                // as present.
                bool isset_timeStarted = false;
                bool isset_estimatedSeconds = false;
                bool isset_totalEncryptedFiles = false;
                bool isset_totalEncryptedFileBytes = false;
                bool isset_totalEncryptedDatabaseFields = false;
                TField field;
                iprot.ReadStructBegin();
                while (true)
                {
                    field = iprot.ReadFieldBegin();
                    if (field.Type == TType.Stop)
                    {
                        break;
                    }

                    switch (field.ID)
                    {
                        case 1:
                            // The wire type must match exactly: if field 1 arrives as I32 instead
                            // of I64, it is skipped and later causes INVALID_DATA.
                            if (field.Type == TType.I64)
                            {
                                TimeStarted = iprot.ReadI64();
                                isset_timeStarted = true;
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        case 2:
                            if (field.Type == TType.I32)
                            {
                                EstimatedSeconds = iprot.ReadI32();
                                isset_estimatedSeconds = true;
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        case 3:
                            if (field.Type == TType.I32)
                            {
                                TotalEncryptedFiles = iprot.ReadI32();
                                isset_totalEncryptedFiles = true;
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        case 4:
                            if (field.Type == TType.I64)
                            {
                                TotalEncryptedFileBytes = iprot.ReadI64();
                                isset_totalEncryptedFileBytes = true;
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        case 5:
                            if (field.Type == TType.I32)
                            {
                                TotalEncryptedDatabaseFields = iprot.ReadI32();
                                isset_totalEncryptedDatabaseFields = true;
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        // Unknown field ids are skipped without error.
                        default:
                            TProtocolUtil.Skip(iprot, field.Type);
                            break;
                    }

                    iprot.ReadFieldEnd();
                }

                iprot.ReadStructEnd();
                // The checks run in field order, so the first missing field decides where the
                // throw happens. Example: with fields 1, 2, 3 and 5 present and 4 absent, the
                // first three checks pass and the throw comes at isset_totalEncryptedFileBytes.
                if (!isset_timeStarted)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_estimatedSeconds)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_totalEncryptedFiles)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_totalEncryptedFileBytes)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_totalEncryptedDatabaseFields)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }
            }
            finally
            {
                iprot.DecrementRecursionDepth();
            }
        }

        public void Write(TProtocol oprot)
        {
            // Depth is raised before writing so that nesting under KeyRotationResponse is counted,
            // and it is lowered in finally.
            oprot.IncrementRecursionDepth();
            try
            {
                TStruct struc = new TStruct("KeyRotationResponseEstimateDetails");
                oprot.WriteStructBegin(struc);
                // One descriptor is reused and updated for each field, so its name, type and id
                // must be changed together.
                TField field = new TField { Name = "timeStarted", Type = TType.I64, ID = 1 };
                oprot.WriteFieldBegin(field);
                oprot.WriteI64(TimeStarted);
                oprot.WriteFieldEnd();
                field.Name = "estimatedSeconds";
                field.Type = TType.I32;
                field.ID = 2;
                oprot.WriteFieldBegin(field);
                oprot.WriteI32(EstimatedSeconds);
                oprot.WriteFieldEnd();
                field.Name = "totalEncryptedFiles";
                field.Type = TType.I32;
                field.ID = 3;
                oprot.WriteFieldBegin(field);
                oprot.WriteI32(TotalEncryptedFiles);
                oprot.WriteFieldEnd();
                field.Name = "totalEncryptedFileBytes";
                field.Type = TType.I64;
                field.ID = 4;
                oprot.WriteFieldBegin(field);
                oprot.WriteI64(TotalEncryptedFileBytes);
                oprot.WriteFieldEnd();
                field.Name = "totalEncryptedDatabaseFields";
                field.Type = TType.I32;
                field.ID = 5;
                oprot.WriteFieldBegin(field);
                oprot.WriteI32(TotalEncryptedDatabaseFields);
                oprot.WriteFieldEnd();
                // The stop marker ends the receiver's field loop.
                oprot.WriteFieldStop();
                oprot.WriteStructEnd();
            }
            finally
            {
                oprot.DecrementRecursionDepth();
            }
        }

        /// <summary>
        /// Generate a printable string representation of this object.
        /// </summary>
        /// <returns>A string.</returns>
        public override string ToString()
        {
            // The text lists all five fields, because every one of them is always written.
            StringBuilder __sb = new StringBuilder("KeyRotationResponseEstimateDetails(");
            __sb.Append(", TimeStarted: ");
            __sb.Append(TimeStarted);
            __sb.Append(", EstimatedSeconds: ");
            __sb.Append(EstimatedSeconds);
            __sb.Append(", TotalEncryptedFiles: ");
            __sb.Append(TotalEncryptedFiles);
            __sb.Append(", TotalEncryptedFileBytes: ");
            __sb.Append(TotalEncryptedFileBytes);
            __sb.Append(", TotalEncryptedDatabaseFields: ");
            __sb.Append(TotalEncryptedDatabaseFields);
            __sb.Append(")");
            return __sb.ToString();
        }
    }
}
