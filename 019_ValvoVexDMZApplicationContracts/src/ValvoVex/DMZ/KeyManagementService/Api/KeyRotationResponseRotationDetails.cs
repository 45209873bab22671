/*
 * Reports the progress of a running key rotation over a Thrift protocol. It carries a start time,
 * completed and total counts for files, file bytes and database fields, runtime and remaining
 * seconds, the current step, two lists of failure records, a schedule, and an optional next-event
 * time. Fields 1 to 13 are required and field 14 is optional. Read accepts fields in any order and
 * builds each list element and the schedule by calling their own Read on the same protocol. It
 * skips unknown or mistyped fields and throws INVALID_DATA after the struct ends if any required
 * field is missing. Write sends the thirteen required fields every time, and field 14 only when
 * its __isset flag is on. Write dereferences both lists and Schedule, so they must be non-null
 * before it is called.
 */
using System;
using System.Collections.Generic;
using System.Text;
using Thrift;
using Thrift.Collections;
using Thrift.Protocol;
using Thrift.Transport;

namespace ValvoVex.DMZ.KeyManagementService.Api
{
  [Serializable]
  public class KeyRotationResponseRotationDetails : TBase
  {
    /// <summary>
    /// Backing store for optional field 14. Being a long, it can never be null, so whether the
    /// field is present is carried only by __isset.nextScheduledEvent.
    /// </summary>
    private long _nextScheduledEvent;

    /// <summary>
    /// The completed and total counters come in pairs: fields 2 and 3 for files, 4 and 5 for file
    /// bytes, 6 and 7 for database fields. The code stores each value as given and never compares a
    /// pair.
    /// </summary>
    public long TimeStarted { get; set; }

    public int CompletedEncryptedFiles { get; set; }

    public int TotalEncryptedFiles { get; set; }

    public long CompletedEncryptedFileBytes { get; set; }

    public long TotalEncryptedFileBytes { get; set; }

    public int CompletedEncryptedDatabaseFields { get; set; }

    public int TotalEncryptedDatabaseFields { get; set; }

    public int RuntimeSeconds { get; set; }

    public int EstimatedSecondsRemaining { get; set; }

    /// <summary>
    /// Stored as an enum but sent on the wire as a 32-bit integer (field 10).
    /// </summary>
    public RotationResponseStep CurrentStep { get; set; }

    /// <summary>
    /// Both lists are required. A parameterless instance has them null, so they must be assigned,
    /// even if only to empty lists, before Write runs.
    /// </summary>
    public List<FailedEncryptedFile> FailedEncryptedFiles { get; set; }

    public List<FailedEncryptedField> FailedEncryptedFields { get; set; }

    /// <summary>
    /// Required nested struct (field 13). Write calls into it directly, unlike the optional detail
    /// structs of the parent response.
    /// </summary>
    public KeyRotationSchedule Schedule { get; set; }

    /// <summary>
    /// Setting this value, even to 0, marks field 14 for output. If it is never set, Write leaves
    /// it out and a reader sees the field as absent.
    /// </summary>
    public long NextScheduledEvent
    {
      get
      {
        return _nextScheduledEvent;
      }
      set
      {
        __isset.nextScheduledEvent = true;
        this._nextScheduledEvent = value;
      }
    }


    /// <summary>
    /// Only field 14 has a flag. Every other field is required and always written.
    /// </summary>
    public Isset __isset;
    [Serializable]
    public struct Isset {
      public bool nextScheduledEvent;
    }

    public KeyRotationResponseRotationDetails() {
    }

    /// <summary>
    /// Sets all thirteen required fields but not NextScheduledEvent, so field 14 stays unflagged
    /// until it is assigned. The lists and the schedule are stored as the same references the
    /// caller passed in.
    /// </summary>
    public KeyRotationResponseRotationDetails(long timeStarted, int completedEncryptedFiles, int totalEncryptedFiles, long completedEncryptedFileBytes, long totalEncryptedFileBytes, int completedEncryptedDatabaseFields, int totalEncryptedDatabaseFields, int runtimeSeconds, int estimatedSecondsRemaining, RotationResponseStep currentStep, List<FailedEncryptedFile> failedEncryptedFiles, List<FailedEncryptedField> failedEncryptedFields, KeyRotationSchedule schedule) : this() {
      this.TimeStarted = timeStarted;
      this.CompletedEncryptedFiles = completedEncryptedFiles;
      this.TotalEncryptedFiles = totalEncryptedFiles;
      this.CompletedEncryptedFileBytes = completedEncryptedFileBytes;
      this.TotalEncryptedFileBytes = totalEncryptedFileBytes;
      this.CompletedEncryptedDatabaseFields = completedEncryptedDatabaseFields;
      this.TotalEncryptedDatabaseFields = totalEncryptedDatabaseFields;
      this.RuntimeSeconds = runtimeSeconds;
      this.EstimatedSecondsRemaining = estimatedSecondsRemaining;
      this.CurrentStep = currentStep;
      this.FailedEncryptedFiles = failedEncryptedFiles;
      this.FailedEncryptedFields = failedEncryptedFields;
      this.Schedule = schedule;
    }

    public void Read (TProtocol iprot)
    {
      iprot.IncrementRecursionDepth();
      try
      {
        // There is one local flag per required field. Field 14 has none because it is optional and
        // records its presence through the property setter instead.
        bool isset_timeStarted = false;
        bool isset_completedEncryptedFiles = false;
        bool isset_totalEncryptedFiles = false;
        bool isset_completedEncryptedFileBytes = false;
        bool isset_totalEncryptedFileBytes = false;
        bool isset_completedEncryptedDatabaseFields = false;
        bool isset_totalEncryptedDatabaseFields = false;
        bool isset_runtimeSeconds = false;
        bool isset_estimatedSecondsRemaining = false;
        bool isset_currentStep = false;
        bool isset_failedEncryptedFiles = false;
        bool isset_failedEncryptedFields = false;
        bool isset_schedule = false;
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
              // Each case checks the wire type before reading. Fields 1, 4, 5 and 14 are 64-bit,
              // and fields 2, 3 and 6 to 10 are 32-bit.
              if (field.Type == TType.I64) {
                TimeStarted = iprot.ReadI64();
                isset_timeStarted = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 2:
              if (field.Type == TType.I32) {
                CompletedEncryptedFiles = iprot.ReadI32();
                isset_completedEncryptedFiles = true;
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
                CompletedEncryptedFileBytes = iprot.ReadI64();
                isset_completedEncryptedFileBytes = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 5:
              if (field.Type == TType.I64) {
                TotalEncryptedFileBytes = iprot.ReadI64();
                isset_totalEncryptedFileBytes = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 6:
              if (field.Type == TType.I32) {
                CompletedEncryptedDatabaseFields = iprot.ReadI32();
                isset_completedEncryptedDatabaseFields = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 7:
              if (field.Type == TType.I32) {
                TotalEncryptedDatabaseFields = iprot.ReadI32();
                isset_totalEncryptedDatabaseFields = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 8:
              if (field.Type == TType.I32) {
                RuntimeSeconds = iprot.ReadI32();
                isset_runtimeSeconds = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 9:
              if (field.Type == TType.I32) {
                EstimatedSecondsRemaining = iprot.ReadI32();
                isset_estimatedSecondsRemaining = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 10:
              if (field.Type == TType.I32) {
                // The integer is cast straight to the enum, so a number with no named member is
                // stored as that plain number.
                CurrentStep = (RotationResponseStep)iprot.ReadI32();
                isset_currentStep = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 11:
              if (field.Type == TType.List) {
                {
                  // A fresh list replaces any earlier one, so if field 11 is repeated, only the
                  // last occurrence's elements remain.
                  FailedEncryptedFiles = new List<FailedEncryptedFile>();
                  TList _list28 = iprot.ReadListBegin();
                  // The loop count comes from the list header. A header of 0 yields an empty list,
                  // which still counts as present.
                  for( int _i29 = 0; _i29 < _list28.Count; ++_i29)
                  {
                    FailedEncryptedFile _elem30;
                    // Each element is created first, then reads its own fields from the protocol,
                    // and only then is appended. Elements keep wire order.
                    _elem30 = new FailedEncryptedFile();
                    _elem30.Read(iprot);
                    FailedEncryptedFiles.Add(_elem30);
                  }
                  iprot.ReadListEnd();
                }
                // The flag is set only after ReadListEnd, so it means the whole list was consumed.
                isset_failedEncryptedFiles = true;
              } else { 
                // A field 11 sent as some other container type, such as a set, is skipped here and
                // then fails the required check after the loop.
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 12:
              if (field.Type == TType.List) {
                {
                  FailedEncryptedFields = new List<FailedEncryptedField>();
                  TList _list31 = iprot.ReadListBegin();
                  for( int _i32 = 0; _i32 < _list31.Count; ++_i32)
                  {
                    FailedEncryptedField _elem33;
                    _elem33 = new FailedEncryptedField();
                    _elem33.Read(iprot);
                    FailedEncryptedFields.Add(_elem33);
                  }
                  iprot.ReadListEnd();
                }
                isset_failedEncryptedFields = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 13:
              if (field.Type == TType.Struct) {
                // The schedule struct reads itself from the same protocol. Unlike field 14, it is
                // tracked by a local required flag, not by __isset.
                Schedule = new KeyRotationSchedule();
                Schedule.Read(iprot);
                isset_schedule = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 14:
              if (field.Type == TType.I64) {
                // Assigning through the property sets __isset.nextScheduledEvent, so a value read
                // here is sent again by a later Write on this object. No local flag is needed
                // because the field is optional.
                NextScheduledEvent = iprot.ReadI64();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            default: 
              TProtocolUtil.Skip(iprot, field.Type);
              break;
          }
          iprot.ReadFieldEnd();
        }
        iprot.ReadStructEnd();
        // These checks run in ID order after the whole struct has been consumed. The first missing
        // field throws, and every check uses the same INVALID_DATA code.
        if (!isset_timeStarted) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_completedEncryptedFiles) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_totalEncryptedFiles) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_completedEncryptedFileBytes) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_totalEncryptedFileBytes) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_completedEncryptedDatabaseFields) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_totalEncryptedDatabaseFields) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_runtimeSeconds) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_estimatedSecondsRemaining) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_currentStep) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_failedEncryptedFiles) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_failedEncryptedFields) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        // Example: a message with fields 1 to 12 and 14 but no field 13 reads all the way through,
        // including both lists, and then throws here.
        if (!isset_schedule) {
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
        TStruct struc = new TStruct("KeyRotationResponseRotationDetails");
        oprot.WriteStructBegin(struc);
        // One field descriptor is reused, with its name, type and ID reset before each
        // WriteFieldBegin. Read dispatches on ID and type, so those must match its cases.
        TField field = new TField();
        field.Name = "timeStarted";
        field.Type = TType.I64;
        field.ID = 1;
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
        field.Name = "currentStep";
        field.Type = TType.I32;
        field.ID = 10;
        oprot.WriteFieldBegin(field);
        oprot.WriteI32((int)CurrentStep);
        oprot.WriteFieldEnd();
        field.Name = "failedEncryptedFiles";
        field.Type = TType.List;
        field.ID = 11;
        oprot.WriteFieldBegin(field);
        {
          // The list header declares the element type as Struct and gives the current Count, which
          // is the number the reader's loop will run to.
          oprot.WriteListBegin(new TList(TType.Struct, FailedEncryptedFiles.Count));
          foreach (FailedEncryptedFile _iter34 in FailedEncryptedFiles)
          {
            // Each element writes itself in list order, which is the same order that Read appends
            // them.
            _iter34.Write(oprot);
          }
          oprot.WriteListEnd();
        }
        oprot.WriteFieldEnd();
        field.Name = "failedEncryptedFields";
        field.Type = TType.List;
        field.ID = 12;
        oprot.WriteFieldBegin(field);
        {
          oprot.WriteListBegin(new TList(TType.Struct, FailedEncryptedFields.Count));
          foreach (FailedEncryptedField _iter35 in FailedEncryptedFields)
          {
            _iter35.Write(oprot);
          }
          oprot.WriteListEnd();
        }
        oprot.WriteFieldEnd();
        field.Name = "schedule";
        field.Type = TType.Struct;
        field.ID = 13;
        oprot.WriteFieldBegin(field);
        // Schedule writes itself as a nested struct and must be non-null at this point.
        Schedule.Write(oprot);
        oprot.WriteFieldEnd();
        // Only the flag is tested, not the value, so a flagged 0 is still sent.
        if (__isset.nextScheduledEvent) {
          field.Name = "nextScheduledEvent";
          field.Type = TType.I64;
          field.ID = 14;
          oprot.WriteFieldBegin(field);
          oprot.WriteI64(NextScheduledEvent);
          oprot.WriteFieldEnd();
        }
        // The Stop marker follows the last field written, whether or not field 14 was included.
        oprot.WriteFieldStop();
        oprot.WriteStructEnd();
      }
      finally
      {
        oprot.DecrementRecursionDepth();
      }
    }

    public override string ToString() {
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
      __sb.Append(", CurrentStep: ");
      __sb.Append(CurrentStep);
      // The lists go through StringBuilder.Append(object), which uses the list's own ToString
      // rather than each element's. Schedule, by contrast, is checked for null first.
      __sb.Append(", FailedEncryptedFiles: ");
      __sb.Append(FailedEncryptedFiles);
      __sb.Append(", FailedEncryptedFields: ");
      __sb.Append(FailedEncryptedFields);
      __sb.Append(", Schedule: ");
      __sb.Append(Schedule== null ? "<null>" : Schedule.ToString());
      // Field 14 appears only when flagged, which matches the condition Write uses.
      if (__isset.nextScheduledEvent) {
        __sb.Append(", NextScheduledEvent: ");
        __sb.Append(NextScheduledEvent);
      }
      __sb.Append(")");
      return __sb.ToString();
    }

  }

}
