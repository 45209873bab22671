using System;
using System.Text;
using Thrift.Protocol;

namespace ValvoVex.XferStatusServer.StatusApi {
  /// <summary>
  /// One field the status list was sorted by, and its direction.
  /// </summary>
  #if !SILVERLIGHT
  [Serializable]
  #endif
  public class SortField : TBase
  {
    /// <summary>
    /// The field name (the generator adds "_" because the field is named like its struct).
    /// </summary>
    public string SortField_ { get; set; }

    /// <summary>
    /// <seealso cref="SortDirectionEnum"/>
    /// </summary>
    public SortDirectionEnum SortDirection { get; set; }

    public SortField() {
    }

    public SortField(string sortField_, SortDirectionEnum sortDirection) : this() {
      this.SortField_ = sortField_;
      this.SortDirection = sortDirection;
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
          switch (field.ID)
          {
            case 1:
              if (field.Type == TType.String) {
                SortField_ = iprot.ReadString();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 2:
              if (field.Type == TType.I32) {
                SortDirection = (SortDirectionEnum)iprot.ReadI32();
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
        TStruct struc = new TStruct("SortField");
        oprot.WriteStructBegin(struc);
        if (SortField_ != null) {
          oprot.WriteFieldBegin(new TField("sortField", TType.String, 1));
          oprot.WriteString(SortField_);
          oprot.WriteFieldEnd();
        }
        oprot.WriteFieldBegin(new TField("sortDirection", TType.I32, 2));
        oprot.WriteI32((int)SortDirection);
        oprot.WriteFieldEnd();
        oprot.WriteFieldStop();
        oprot.WriteStructEnd();
      }
      finally
      {
        oprot.DecrementRecursionDepth();
      }
    }

    public override string ToString() {
      StringBuilder __sb = new StringBuilder("SortField(");
      __sb.Append("SortField_: ");
      __sb.Append(SortField_);
      __sb.Append(", SortDirection: ");
      __sb.Append(SortDirection);
      __sb.Append(")");
      return __sb.ToString();
    }

  }

}
