using System;
using System.Collections.Generic;
using System.Text;
using Thrift.Protocol;

namespace ValvoVex.XferStatusServer.StatusApi {
  /// <summary>
  /// A transfer status query: status and text filters, free search, time windows in seconds,
  /// sorting and paging (Page is 1-based).
  /// </summary>
  #if !SILVERLIGHT
  [Serializable]
  #endif
  public class XferStatusRequest : TBase
  {
    public List<TransferStatusEnum> TransferStatus { get; set; }

    public int Page { get; set; }

    public int PerPage { get; set; }

    public string SortField { get; set; }

    public string SortDirection { get; set; }

    public int RecentlyCompletedPeriod { get; set; }

    public int StatusDistributionPeriod { get; set; }

    public string UserLoginName { get; set; }

    public string UserRealName { get; set; }

    public string UserIp { get; set; }

    public string FolderName { get; set; }

    public string FileName { get; set; }

    public string Search { get; set; }

    public XferStatusRequest() {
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
                TransferStatus = new List<TransferStatusEnum>();
                TList _list0 = iprot.ReadListBegin();
                for (int _i1 = 0; _i1 < _list0.Count; ++_i1)
                {
                  TransferStatus.Add((TransferStatusEnum)iprot.ReadI32());
                }
                iprot.ReadListEnd();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 2:
              if (field.Type == TType.I32) {
                Page = iprot.ReadI32();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 3:
              if (field.Type == TType.I32) {
                PerPage = iprot.ReadI32();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 4:
              if (field.Type == TType.String) {
                SortField = iprot.ReadString();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 5:
              if (field.Type == TType.String) {
                SortDirection = iprot.ReadString();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 6:
              if (field.Type == TType.I32) {
                RecentlyCompletedPeriod = iprot.ReadI32();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 7:
              if (field.Type == TType.I32) {
                StatusDistributionPeriod = iprot.ReadI32();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 8:
              if (field.Type == TType.String) {
                UserLoginName = iprot.ReadString();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 9:
              if (field.Type == TType.String) {
                UserRealName = iprot.ReadString();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 10:
              if (field.Type == TType.String) {
                UserIp = iprot.ReadString();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 11:
              if (field.Type == TType.String) {
                FolderName = iprot.ReadString();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 12:
              if (field.Type == TType.String) {
                FileName = iprot.ReadString();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 13:
              if (field.Type == TType.String) {
                Search = iprot.ReadString();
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
        TStruct struc = new TStruct("XferStatusRequest");
        oprot.WriteStructBegin(struc);
        if (TransferStatus != null) {
          oprot.WriteFieldBegin(new TField("transferStatus", TType.List, 1));
          oprot.WriteListBegin(new TList(TType.I32, TransferStatus.Count));
          foreach (TransferStatusEnum _iter2 in TransferStatus)
          {
            oprot.WriteI32((int)_iter2);
          }
          oprot.WriteListEnd();
          oprot.WriteFieldEnd();
        }
        WriteI32Field(oprot, "page", 2, Page);
        WriteI32Field(oprot, "perPage", 3, PerPage);
        WriteStringField(oprot, "sortField", 4, SortField);
        WriteStringField(oprot, "sortDirection", 5, SortDirection);
        WriteI32Field(oprot, "recentlyCompletedPeriod", 6, RecentlyCompletedPeriod);
        WriteI32Field(oprot, "statusDistributionPeriod", 7, StatusDistributionPeriod);
        WriteStringField(oprot, "userLoginName", 8, UserLoginName);
        WriteStringField(oprot, "userRealName", 9, UserRealName);
        WriteStringField(oprot, "userIp", 10, UserIp);
        WriteStringField(oprot, "folderName", 11, FolderName);
        WriteStringField(oprot, "fileName", 12, FileName);
        WriteStringField(oprot, "search", 13, Search);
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

    /// <summary>
    /// Optional text fields: a null value is left out of the message and reads back as null.
    /// </summary>
    private static void WriteStringField(TProtocol oprot, string name, short id, string value)
    {
      if (value == null) {
        return;
      }
      oprot.WriteFieldBegin(new TField(name, TType.String, id));
      oprot.WriteString(value);
      oprot.WriteFieldEnd();
    }

    public override string ToString() {
      StringBuilder __sb = new StringBuilder("XferStatusRequest(");
      __sb.Append("TransferStatus: ");
      __sb.Append(TransferStatus == null ? "<null>" : string.Join(",", TransferStatus));
      __sb.Append(", Page: ");
      __sb.Append(Page);
      __sb.Append(", PerPage: ");
      __sb.Append(PerPage);
      __sb.Append(", SortField: ");
      __sb.Append(SortField);
      __sb.Append(", SortDirection: ");
      __sb.Append(SortDirection);
      __sb.Append(", RecentlyCompletedPeriod: ");
      __sb.Append(RecentlyCompletedPeriod);
      __sb.Append(", StatusDistributionPeriod: ");
      __sb.Append(StatusDistributionPeriod);
      __sb.Append(", UserLoginName: ");
      __sb.Append(UserLoginName);
      __sb.Append(", UserRealName: ");
      __sb.Append(UserRealName);
      __sb.Append(", UserIp: ");
      __sb.Append(UserIp);
      __sb.Append(", FolderName: ");
      __sb.Append(FolderName);
      __sb.Append(", FileName: ");
      __sb.Append(FileName);
      __sb.Append(", Search: ");
      __sb.Append(Search);
      __sb.Append(")");
      return __sb.ToString();
    }

  }

}
