/*
 * Holds the five numbers of a rotation estimate and moves them over a Thrift protocol: a start
 * time, a seconds value, and counts of encrypted files, file bytes and database fields. All five
 * fields are required. Write always sends them in ID order, and Read throws INVALID_DATA once the
 * struct has ended if any of the five failed to arrive with its expected wire type. The type keeps
 * no __isset flags because it has no optional fields. Read and Write each raise the protocol's
 * recursion depth for their duration, on top of whatever depth the caller has already reached.
 */
using System;
using System.Text;
using Thrift;
using Thrift.Collections;
using Thrift.Protocol;
using Thrift.Transport;

namespace ValvoVex.DMZ.KeyManagementService.Api
{
  [Serializable]
  public class KeyRotationResponseEstimateDetails : TBase
  {

    /// <summary>
    /// Fields 1 and 4 travel as 64-bit integers and the other three as 32-bit. Changing a
    /// property's type here without changing the matching TType in both Read and Write breaks the
    /// wire format.
    /// </summary>
    public long TimeStarted { get; set; }

    public int EstimatedSeconds { get; set; }

    public int TotalEncryptedFiles { get; set; }

    public long TotalEncryptedFileBytes { get; set; }

    public int TotalEncryptedDatabaseFields { get; set; }

    public KeyRotationResponseEstimateDetails() {
    }

    /// <summary>
    /// Fills all five required values. The parameterless constructor leaves them at zero, and Write
    /// sends those zeros as real values because nothing marks them unset.
    /// </summary>
    public KeyRotationResponseEstimateDetails(long timeStarted, int estimatedSeconds, int totalEncryptedFiles, long totalEncryptedFileBytes, int totalEncryptedDatabaseFields) : this() {
      this.TimeStarted = timeStarted;
      this.EstimatedSeconds = estimatedSeconds;
      this.TotalEncryptedFiles = totalEncryptedFiles;
      this.TotalEncryptedFileBytes = totalEncryptedFileBytes;
      this.TotalEncryptedDatabaseFields = totalEncryptedDatabaseFields;
    }

    public void Read (TProtocol iprot)
    {
      iprot.IncrementRecursionDepth();
      try
      {
        // These local flags track which required fields arrived during this one call. They are not
        // kept on the object, so a second Read starts over.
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
          if (field.Type == TType.Stop) { 
            break;
          }
          switch (field.ID)
          {
            case 1:
              // The type check comes first. TimeStarted sent as a 32-bit value is skipped rather
              // than widened, which then fails the required check after the loop.
              if (field.Type == TType.I64) {
                TimeStarted = iprot.ReadI64();
                isset_timeStarted = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 2:
              if (field.Type == TType.I32) {
                EstimatedSeconds = iprot.ReadI32();
                isset_estimatedSeconds = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 3:
              if (field.Type == TType.I32) {
                TotalEncryptedFiles = iprot.ReadI32();
                isset_totalEncryptedFiles = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 4:
              if (field.Type == TType.I64) {
                TotalEncryptedFileBytes = iprot.ReadI64();
                isset_totalEncryptedFileBytes = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 5:
              if (field.Type == TType.I32) {
                TotalEncryptedDatabaseFields = iprot.ReadI32();
                isset_totalEncryptedDatabaseFields = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            // Unknown IDs are skipped, so a message carrying extra fields still parses as long as
            // fields 1 to 5 are present.
            default: 
              TProtocolUtil.Skip(iprot, field.Type);
              break;
          }
          iprot.ReadFieldEnd();
        }
        iprot.ReadStructEnd();
        // The checks run in ID order and all raise the same INVALID_DATA code, so the exception
        // does not say which field was missing.
        if (!isset_timeStarted) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_estimatedSeconds) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_totalEncryptedFiles) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_totalEncryptedFileBytes) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_totalEncryptedDatabaseFields) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
      }
      finally
      {
        iprot.DecrementRecursionDepth();
      }
    }

    public void Write(TProtocol oprot) {
      oprot.IncrementRecursionDepth();
      try
      {
        // The names are handed to the protocol, but Read dispatches only on field ID and type. A
        // rename changes nothing on the wire for ID-based matching.
        TStruct struc = new TStruct("KeyRotationResponseEstimateDetails");
        oprot.WriteStructBegin(struc);
        TField field = new TField();
        field.Name = "timeStarted";
        field.Type = TType.I64;
        field.ID = 1;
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
        // No optional fields follow, so the Stop marker comes right after field 5.
        oprot.WriteFieldStop();
        oprot.WriteStructEnd();
      }
      finally
      {
        oprot.DecrementRecursionDepth();
      }
    }

    public override string ToString() {
      // Every value is shown unconditionally because all five are always present.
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
