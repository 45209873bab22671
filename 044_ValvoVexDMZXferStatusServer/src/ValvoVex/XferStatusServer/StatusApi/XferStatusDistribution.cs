using System;
using System.Text;
using Thrift.Protocol;

namespace ValvoVex.XferStatusServer.StatusApi {
  /// <summary>
  /// Counts of transfers per status in the distribution window, plus those that finished in the
  /// last 30 seconds.
  /// </summary>
  #if !SILVERLIGHT
  [Serializable]
  #endif
  public class XferStatusDistribution : TBase
  {
    public int Active { get; set; }

    public int Stalled { get; set; }

    public int Completed { get; set; }

    public int Failed { get; set; }

    public int LingeringTransfers { get; set; }

    public XferStatusDistribution() {
    }

    public void Read (TProtocol iprot)
    {
      iprot.IncrementRecursionDepth();
      try
      {
        TField field;
        iprot.ReadStructBegin();
        while (true)
        {
          field = iprot.ReadFieldBegin();
          if (field.Type == TType.Stop) { 
            break;
          }
          if (field.Type != TType.I32) {
            TProtocolUtil.Skip(iprot, field.Type);
            iprot.ReadFieldEnd();
            continue;
          }
          switch (field.ID)
          {
            case 1:
              Active = iprot.ReadI32();
              break;
            case 2:
              Stalled = iprot.ReadI32();
              break;
            case 3:
              Completed = iprot.ReadI32();
              break;
            case 4:
              Failed = iprot.ReadI32();
              break;
            case 5:
              LingeringTransfers = iprot.ReadI32();
              break;
            default: 
              TProtocolUtil.Skip(iprot, field.Type);
              break;
          }

          iprot.ReadFieldEnd();
        }

        iprot.ReadStructEnd();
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
        TStruct struc = new TStruct("XferStatusDistribution");
        oprot.WriteStructBegin(struc);
        WriteI32Field(oprot, "active", 1, Active);
        WriteI32Field(oprot, "stalled", 2, Stalled);
        WriteI32Field(oprot, "completed", 3, Completed);
        WriteI32Field(oprot, "failed", 4, Failed);
        WriteI32Field(oprot, "lingeringTransfers", 5, LingeringTransfers);
        oprot.WriteFieldStop();
        oprot.WriteStructEnd();
      }
      finally
      {
        oprot.DecrementRecursionDepth();
      }
    }

    private static void WriteI32Field(TProtocol oprot, string name, short id, int value)
    {
      oprot.WriteFieldBegin(new TField(name, TType.I32, id));
      oprot.WriteI32(value);
      oprot.WriteFieldEnd();
    }

    public override string ToString() {
      StringBuilder __sb = new StringBuilder("XferStatusDistribution(");
      __sb.Append("Active: ");
      __sb.Append(Active);
      __sb.Append(", Stalled: ");
      __sb.Append(Stalled);
      __sb.Append(", Completed: ");
      __sb.Append(Completed);
      __sb.Append(", Failed: ");
      __sb.Append(Failed);
      __sb.Append(", LingeringTransfers: ");
      __sb.Append(LingeringTransfers);
      __sb.Append(")");
      return __sb.ToString();
    }

  }

}
