using System;
using System.Collections.Generic;
using System.Text;
using Thrift.Protocol;

namespace ValvoVex.XferStatusServer.StatusApi {
  /// <summary>
  /// One page of transfer statuses, the status distribution, the fields actually sorted by and
  /// the paging actually applied.
  /// </summary>
  #if !SILVERLIGHT
  [Serializable]
  #endif
  public class XferStatusResponse : TBase
  {
    public List<XferStatusThrift> Statuses { get; set; }

    public XferStatusDistribution StatusDistribution { get; set; }

    public long TotalItems { get; set; }

    public List<SortField> SortedFields { get; set; }

    public int ActualPageNumber { get; set; }

    public int CalculatedPageSize { get; set; }

    public XferStatusResponse() {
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
              if (field.Type == TType.List) {
                Statuses = new List<XferStatusThrift>();
                TList _list0 = iprot.ReadListBegin();
                for (int _i1 = 0; _i1 < _list0.Count; ++_i1)
                {
                  XferStatusThrift _elem2 = new XferStatusThrift();
                  _elem2.Read(iprot);
                  Statuses.Add(_elem2);
                }
                iprot.ReadListEnd();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 2:
              if (field.Type == TType.Struct) {
                StatusDistribution = new XferStatusDistribution();
                StatusDistribution.Read(iprot);
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 3:
              if (field.Type == TType.I64) {
                TotalItems = iprot.ReadI64();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 4:
              if (field.Type == TType.List) {
                SortedFields = new List<SortField>();
                TList _list3 = iprot.ReadListBegin();
                for (int _i4 = 0; _i4 < _list3.Count; ++_i4)
                {
                  SortField _elem5 = new SortField();
                  _elem5.Read(iprot);
                  SortedFields.Add(_elem5);
                }
                iprot.ReadListEnd();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 5:
              if (field.Type == TType.I32) {
                ActualPageNumber = iprot.ReadI32();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 6:
              if (field.Type == TType.I32) {
                CalculatedPageSize = iprot.ReadI32();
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
        TStruct struc = new TStruct("XferStatusResponse");
        oprot.WriteStructBegin(struc);
        if (Statuses != null) {
          oprot.WriteFieldBegin(new TField("statuses", TType.List, 1));
          oprot.WriteListBegin(new TList(TType.Struct, Statuses.Count));
          foreach (XferStatusThrift _iter6 in Statuses)
          {
            _iter6.Write(oprot);
          }
          oprot.WriteListEnd();
          oprot.WriteFieldEnd();
        }
        if (StatusDistribution != null) {
          oprot.WriteFieldBegin(new TField("statusDistribution", TType.Struct, 2));
          StatusDistribution.Write(oprot);
          oprot.WriteFieldEnd();
        }
        oprot.WriteFieldBegin(new TField("totalItems", TType.I64, 3));
        oprot.WriteI64(TotalItems);
        oprot.WriteFieldEnd();
        if (SortedFields != null) {
          oprot.WriteFieldBegin(new TField("sortedFields", TType.List, 4));
          oprot.WriteListBegin(new TList(TType.Struct, SortedFields.Count));
          foreach (SortField _iter7 in SortedFields)
          {
            _iter7.Write(oprot);
          }
          oprot.WriteListEnd();
          oprot.WriteFieldEnd();
        }
        oprot.WriteFieldBegin(new TField("actualPageNumber", TType.I32, 5));
        oprot.WriteI32(ActualPageNumber);
        oprot.WriteFieldEnd();
        oprot.WriteFieldBegin(new TField("calculatedPageSize", TType.I32, 6));
        oprot.WriteI32(CalculatedPageSize);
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
      StringBuilder __sb = new StringBuilder("XferStatusResponse(");
      __sb.Append("Statuses: ");
      __sb.Append(Statuses == null ? "<null>" : Statuses.Count + " items");
      __sb.Append(", StatusDistribution: ");
      __sb.Append(StatusDistribution);
      __sb.Append(", TotalItems: ");
      __sb.Append(TotalItems);
      __sb.Append(", SortedFields: ");
      __sb.Append(SortedFields == null ? "<null>" : string.Join(",", SortedFields));
      __sb.Append(", ActualPageNumber: ");
      __sb.Append(ActualPageNumber);
      __sb.Append(", CalculatedPageSize: ");
      __sb.Append(CalculatedPageSize);
      __sb.Append(")");
      return __sb.ToString();
    }

  }

}
