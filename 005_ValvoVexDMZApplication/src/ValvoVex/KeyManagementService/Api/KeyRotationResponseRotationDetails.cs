/*
 * Holds progress figures for a running key rotation and reads and writes them with the Thrift
 * protocol as nine required fields of one struct. Files, file bytes and database fields each come
 * as a completed and total pair, followed by runtime seconds and remaining seconds. The byte
 * counts and the start time are 64-bit on the wire, and the rest are 32-bit. Read accepts fields
 * in any order and skips unknown ids and mistyped fields, then throws TProtocolException with
 * INVALID_DATA after the stop marker if any of the nine did not arrive with the right type. Write
 * always emits all nine in id order, and KeyRotationResponse reads and writes this class as its
 * optional field 4.
 */
using System.Text;
using Thrift.Protocol;

namespace ValvoVex.KeyManagementService.Api
{
    [global::System.Serializable]
    public class KeyRotationResponseRotationDetails : TBase
    {
        /// <summary>
        /// Read as I64 under field id 1.
        /// </summary>
        public long TimeStarted { get; set; }

        /// <summary>
        /// Completed and total counts are sent as separate fields. Nothing here relates or bounds
        /// them, so the receiver gets whatever pair was set.
        /// </summary>
        public int CompletedEncryptedFiles { get; set; }

        public int TotalEncryptedFiles { get; set; }

        /// <summary>
        /// Both byte counts are 64-bit, unlike the file and database-field counts beside them, so
        /// changing a type here must be matched at field ids 4 and 5 in both Read and Write.
        /// </summary>
        public long CompletedEncryptedFileBytes { get; set; }

        public long TotalEncryptedFileBytes { get; set; }

        public int CompletedEncryptedDatabaseFields { get; set; }

        public int TotalEncryptedDatabaseFields { get; set; }

        /// <summary>
        /// Runtime and remaining seconds are the 32-bit fields 8 and 9.
        /// </summary>
        public int RuntimeSeconds { get; set; }

        public int EstimatedSecondsRemaining { get; set; }

        /// <summary>
        /// An unfilled instance serializes as nine zeros, because Write checks no presence.
        /// </summary>
        public KeyRotationResponseRotationDetails()
        {
        }

        /// <summary>
        /// The parameters follow field ids 1 to 9 in order.
        /// </summary>
        public KeyRotationResponseRotationDetails(long timeStarted, int completedEncryptedFiles, int totalEncryptedFiles, long completedEncryptedFileBytes, long totalEncryptedFileBytes, int completedEncryptedDatabaseFields, int totalEncryptedDatabaseFields, int runtimeSeconds, int estimatedSecondsRemaining) : this()
        {
            TimeStarted = timeStarted;
            CompletedEncryptedFiles = completedEncryptedFiles;
            TotalEncryptedFiles = totalEncryptedFiles;
            CompletedEncryptedFileBytes = completedEncryptedFileBytes;
            TotalEncryptedFileBytes = totalEncryptedFileBytes;
            CompletedEncryptedDatabaseFields = completedEncryptedDatabaseFields;
            TotalEncryptedDatabaseFields = totalEncryptedDatabaseFields;
            RuntimeSeconds = runtimeSeconds;
            EstimatedSecondsRemaining = estimatedSecondsRemaining;
        }

        public void Read(TProtocol iprot)
        {
            // The depth counter is raised here and restored in finally, so an INVALID_DATA throw
            // below still leaves it balanced for the enclosing KeyRotationResponse read.
            iprot.IncrementRecursionDepth();
            try
            {
                // The presence flags are local and reset on every call. A reused instance keeps
                // its old property values, yet a field missing from this stream still fails the
                // check.
                bool isset_timeStarted = false;
                bool isset_completedEncryptedFiles = false;
                bool isset_totalEncryptedFiles = false;
                bool isset_completedEncryptedFileBytes = false;
                bool isset_totalEncryptedFileBytes = false;
                bool isset_completedEncryptedDatabaseFields = false;
                bool isset_totalEncryptedDatabaseFields = false;
                bool isset_runtimeSeconds = false;
                bool isset_estimatedSecondsRemaining = false;
                TField field;
                iprot.ReadStructBegin();
                // The loop runs until a stop marker, so the order of fields on the wire does not
                // matter.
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
                            // Each case reads the value only when the wire type matches the
                            // declared one. Otherwise the value is skipped and its flag stays
                            // false.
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
                                CompletedEncryptedFiles = iprot.ReadI32();
                                isset_completedEncryptedFiles = true;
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
                        // Field 4 expects I64, while the neighbouring count fields expect I32.
                        // Example: a completedEncryptedFileBytes sent as I32 is skipped, and the
                        // check after the loop throws.
                        case 4:
                            if (field.Type == TType.I64)
                            {
                                CompletedEncryptedFileBytes = iprot.ReadI64();
                                isset_completedEncryptedFileBytes = true;
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        case 5:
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
                        case 6:
                            if (field.Type == TType.I32)
                            {
                                CompletedEncryptedDatabaseFields = iprot.ReadI32();
                                isset_completedEncryptedDatabaseFields = true;
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        case 7:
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
                        case 8:
                            if (field.Type == TType.I32)
                            {
                                RuntimeSeconds = iprot.ReadI32();
                                isset_runtimeSeconds = true;
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        case 9:
                            if (field.Type == TType.I32)
                            {
                                EstimatedSecondsRemaining = iprot.ReadI32();
                                isset_estimatedSecondsRemaining = true;
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        // Unknown ids, including any above 9, are skipped, so a stream carrying
                        // extra fields does not break reading.
                        default:
                            TProtocolUtil.Skip(iprot, field.Type);
                            break;
                    }

                    iprot.ReadFieldEnd();
                }

                iprot.ReadStructEnd();
                // The checks run in id order and stop at the first gap. Example: with fields 1 to
                // 8 present and 9 missing, the throw comes only at
                // isset_estimatedSecondsRemaining, after the properties for fields 1 to 8 have
                // already been set on this instance.
                if (!isset_timeStarted)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_completedEncryptedFiles)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_totalEncryptedFiles)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_completedEncryptedFileBytes)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_totalEncryptedFileBytes)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_completedEncryptedDatabaseFields)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_totalEncryptedDatabaseFields)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_runtimeSeconds)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_estimatedSecondsRemaining)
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
            oprot.IncrementRecursionDepth();
            try
            {
                // All nine fields are written unconditionally with ids 1 to 9. Their types must
                // match the cases in Read, or the receiver skips that field and then rejects the
                // struct.
                TStruct struc = new TStruct("KeyRotationResponseRotationDetails");
                oprot.WriteStructBegin(struc);
                // One descriptor is reused and updated field by field, with its name, type and id
                // reassigned each time.
                TField field = new TField { Name = "timeStarted", Type = TType.I64, ID = 1 };
                oprot.WriteFieldBegin(field);
                oprot.WriteI64(TimeStarted);
                oprot.WriteFieldEnd();
                field.Name = "completedEncryptedFiles";
                field.Type = TType.I32;
                field.ID = 2;
                oprot.WriteFieldBegin(field);
                oprot.WriteI32(CompletedEncryptedFiles);
                oprot.WriteFieldEnd();
                field.Name = "totalEncryptedFiles";
                field.Type = TType.I32;
                field.ID = 3;
                oprot.WriteFieldBegin(field);
                oprot.WriteI32(TotalEncryptedFiles);
                oprot.WriteFieldEnd();
                field.Name = "completedEncryptedFileBytes";
                field.Type = TType.I64;
                field.ID = 4;
                oprot.WriteFieldBegin(field);
                oprot.WriteI64(CompletedEncryptedFileBytes);
                oprot.WriteFieldEnd();
                field.Name = "totalEncryptedFileBytes";
                field.Type = TType.I64;
                field.ID = 5;
                oprot.WriteFieldBegin(field);
                oprot.WriteI64(TotalEncryptedFileBytes);
                oprot.WriteFieldEnd();
                field.Name = "completedEncryptedDatabaseFields";
                field.Type = TType.I32;
                field.ID = 6;
                oprot.WriteFieldBegin(field);
                oprot.WriteI32(CompletedEncryptedDatabaseFields);
                oprot.WriteFieldEnd();
                field.Name = "totalEncryptedDatabaseFields";
                field.Type = TType.I32;
                field.ID = 7;
                oprot.WriteFieldBegin(field);
                oprot.WriteI32(TotalEncryptedDatabaseFields);
                oprot.WriteFieldEnd();
                field.Name = "runtimeSeconds";
                field.Type = TType.I32;
                field.ID = 8;
                oprot.WriteFieldBegin(field);
                oprot.WriteI32(RuntimeSeconds);
                oprot.WriteFieldEnd();
                field.Name = "estimatedSecondsRemaining";
                field.Type = TType.I32;
                field.ID = 9;
                oprot.WriteFieldBegin(field);
                oprot.WriteI32(EstimatedSecondsRemaining);
                oprot.WriteFieldEnd();
                // The stop marker ends the field loop in the receiving Read.
                oprot.WriteFieldStop();
                oprot.WriteStructEnd();
            }
            finally
            {
                // The depth is lowered in finally, so a failing write still restores it.
                oprot.DecrementRecursionDepth();
            }
        }

        /// <summary>
        /// Generate a printable string representation of this object.
        /// </summary>
        /// <returns>A string.</returns>
        public override string ToString()
        {
            // Lists all nine fields in id order, since this class has no optional part to leave
            // out.
            StringBuilder __sb = new StringBuilder("KeyRotationResponseRotationDetails(");
            __sb.Append(", TimeStarted: ");
            __sb.Append(TimeStarted);
            __sb.Append(", CompletedEncryptedFiles: ");
            __sb.Append(CompletedEncryptedFiles);
            __sb.Append(", TotalEncryptedFiles: ");
            __sb.Append(TotalEncryptedFiles);
            __sb.Append(", CompletedEncryptedFileBytes: ");
            __sb.Append(CompletedEncryptedFileBytes);
            __sb.Append(", TotalEncryptedFileBytes: ");
            __sb.Append(TotalEncryptedFileBytes);
            __sb.Append(", CompletedEncryptedDatabaseFields: ");
            __sb.Append(CompletedEncryptedDatabaseFields);
            __sb.Append(", TotalEncryptedDatabaseFields: ");
            __sb.Append(TotalEncryptedDatabaseFields);
            __sb.Append(", RuntimeSeconds: ");
            __sb.Append(RuntimeSeconds);
            __sb.Append(", EstimatedSecondsRemaining: ");
            __sb.Append(EstimatedSecondsRemaining);
            __sb.Append(")");
            return __sb.ToString();
        }
    }
}
