using System;
using System.Text;
using Thrift;
using Thrift.Collections;
using Thrift.Protocol;
using Thrift.Transport;
using System.Security.Authentication;
namespace ValvoVex.XferStatusServer.StatusApi {
  #if !SILVERLIGHT
  [Serializable]
  #endif
  public class XferStatusThrift : TBase
  {
    private long _timeEnded;
    private string _statusMessage;
    private int _errorCode;

    public int NodeNum { get; set; }

    /// <summary>
    /// <seealso cref="TransferModuleTypeEnum"/>
    /// </summary>
    public TransferModuleTypeEnum ModuleName { get; set; }

    /// <summary>
    /// <seealso cref="TransferDirectionEnum"/>
    /// </summary>
    public TransferDirectionEnum Direction { get; set; }

    public int OrgId { get; set; }

    public string UserId { get; set; }

    public string UserLoginName { get; set; }

    public string UserRealName { get; set; }

    public string UserIp { get; set; }

    public long TimeStarted { get; set; }

    public long TimeEnded
    {
      get
      {
        return _timeEnded;
      }
      set
      {
        __isset.timeEnded = true;
        this._timeEnded = value;
      }
    }

    public long CurrentBytes { get; set; }

    public long TotalBytes { get; set; }

    public string FileId { get; set; }

    public string FileName { get; set; }

    public string FolderId { get; set; }

    public string FolderName { get; set; }

    public string FolderPath { get; set; }

    public int FolderType { get; set; }

    public long TransferRate { get; set; }

    /// <summary>
    /// <seealso cref="TransferStatusEnum"/>
    /// </summary>
    public TransferStatusEnum TransferStatus { get; set; }

    public string AgentBrand { get; set; }

    public string AgentVersion { get; set; }

    public bool IntegrityVerified { get; set; }

    public string StatusMessage
    {
      get
      {
        return _statusMessage;
      }
      set
      {
        __isset.statusMessage = true;
        this._statusMessage = value;
      }
    }

    public int ErrorCode
    {
      get
      {
        return _errorCode;
      }
      set
      {
        __isset.errorCode = true;
        this._errorCode = value;
      }
    }


    public Isset __isset;
    #if !SILVERLIGHT
    [Serializable]
    #endif
    public struct Isset {
      public bool timeEnded;
      public bool statusMessage;
      public bool errorCode;
    }

    public XferStatusThrift() {
    }

    public XferStatusThrift(int nodeNum, TransferModuleTypeEnum moduleName, TransferDirectionEnum direction, int orgId, string userId, string userLoginName, string userRealName, string userIp, long timeStarted, long currentBytes, long totalBytes, string fileId, string fileName, string folderId, string folderName, string folderPath, int folderType, long transferRate, TransferStatusEnum transferStatus, string agentBrand, string agentVersion, bool integrityVerified) : this() {
      this.NodeNum = nodeNum;
      this.ModuleName = moduleName;
      this.Direction = direction;
      this.OrgId = orgId;
      this.UserId = userId;
      this.UserLoginName = userLoginName;
      this.UserRealName = userRealName;
      this.UserIp = userIp;
      this.TimeStarted = timeStarted;
      this.CurrentBytes = currentBytes;
      this.TotalBytes = totalBytes;
      this.FileId = fileId;
      this.FileName = fileName;
      this.FolderId = folderId;
      this.FolderName = folderName;
      this.FolderPath = folderPath;
      this.FolderType = folderType;
      this.TransferRate = transferRate;
      this.TransferStatus = transferStatus;
      this.AgentBrand = agentBrand;
      this.AgentVersion = agentVersion;
      this.IntegrityVerified = integrityVerified;
    }

    public void Read (TProtocol iprot)
    {
      iprot.IncrementRecursionDepth();
      try
      {
        bool isset_nodeNum = false;
        bool isset_moduleName = false;
        bool isset_direction = false;
        bool isset_orgId = false;
        bool isset_userId = false;
        bool isset_userLoginName = false;
        bool isset_userRealName = false;
        bool isset_userIp = false;
        bool isset_timeStarted = false;
        bool isset_currentBytes = false;
        bool isset_totalBytes = false;
        bool isset_fileId = false;
        bool isset_fileName = false;
        bool isset_folderId = false;
        bool isset_folderName = false;
        bool isset_folderPath = false;
        bool isset_folderType = false;
        bool isset_transferRate = false;
        bool isset_transferStatus = false;
        bool isset_agentBrand = false;
        bool isset_agentVersion = false;
        bool isset_integrityVerified = false;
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
              if (field.Type == TType.I32) {
                NodeNum = iprot.ReadI32();
                isset_nodeNum = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 2:
              if (field.Type == TType.I32) {
                ModuleName = (TransferModuleTypeEnum)iprot.ReadI32();
                isset_moduleName = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 3:
              if (field.Type == TType.I32) {
                Direction = (TransferDirectionEnum)iprot.ReadI32();
                isset_direction = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 4:
              if (field.Type == TType.I32) {
                OrgId = iprot.ReadI32();
                isset_orgId = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 5:
              if (field.Type == TType.String) {
                UserId = iprot.ReadString();
                isset_userId = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 6:
              if (field.Type == TType.String) {
                UserLoginName = iprot.ReadString();
                isset_userLoginName = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 7:
              if (field.Type == TType.String) {
                UserRealName = iprot.ReadString();
                isset_userRealName = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 8:
              if (field.Type == TType.String) {
                UserIp = iprot.ReadString();
                isset_userIp = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 9:
              if (field.Type == TType.I64) {
                TimeStarted = iprot.ReadI64();
                isset_timeStarted = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 10:
              if (field.Type == TType.I64) {
                TimeEnded = iprot.ReadI64();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 11:
              if (field.Type == TType.I64) {
                CurrentBytes = iprot.ReadI64();
                isset_currentBytes = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 12:
              if (field.Type == TType.I64) {
                TotalBytes = iprot.ReadI64();
                isset_totalBytes = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 13:
              if (field.Type == TType.String) {
                FileId = iprot.ReadString();
                isset_fileId = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 14:
              if (field.Type == TType.String) {
                FileName = iprot.ReadString();
                isset_fileName = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 15:
              if (field.Type == TType.String) {
                FolderId = iprot.ReadString();
                isset_folderId = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 16:
              if (field.Type == TType.String) {
                FolderName = iprot.ReadString();
                isset_folderName = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 17:
              if (field.Type == TType.String) {
                FolderPath = iprot.ReadString();
                isset_folderPath = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 18:
              if (field.Type == TType.I32) {
                FolderType = iprot.ReadI32();
                isset_folderType = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 19:
              if (field.Type == TType.I64) {
                TransferRate = iprot.ReadI64();
                isset_transferRate = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 20:
              if (field.Type == TType.I32) {
                TransferStatus = (TransferStatusEnum)iprot.ReadI32();
                isset_transferStatus = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 21:
              if (field.Type == TType.String) {
                AgentBrand = iprot.ReadString();
                isset_agentBrand = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 22:
              if (field.Type == TType.String) {
                AgentVersion = iprot.ReadString();
                isset_agentVersion = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 23:
              if (field.Type == TType.Bool) {
                IntegrityVerified = iprot.ReadBool();
                isset_integrityVerified = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 24:
              if (field.Type == TType.String) {
                StatusMessage = iprot.ReadString();
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 25:
              if (field.Type == TType.I32) {
                ErrorCode = iprot.ReadI32();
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
        if (!isset_nodeNum)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_moduleName)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_direction)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_orgId)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_userId)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_userLoginName)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_userRealName)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_userIp)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_timeStarted)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_currentBytes)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_totalBytes)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_fileId)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_fileName)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_folderId)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_folderName)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_folderPath)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_folderType)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_transferRate)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_transferStatus)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_agentBrand)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_agentVersion)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        if (!isset_integrityVerified)
          throw new TProtocolException(TProtocolException.INVALID_DATA);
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
        TStruct struc = new TStruct("XferStatusThrift");
        oprot.WriteStructBegin(struc);
        TField field = new TField();
        field.Name = "nodeNum";
        field.Type = TType.I32;
        field.ID = 1;
        oprot.WriteFieldBegin(field);
        oprot.WriteI32(NodeNum);
        oprot.WriteFieldEnd();
        field.Name = "moduleName";
        field.Type = TType.I32;
        field.ID = 2;
        oprot.WriteFieldBegin(field);
        oprot.WriteI32((int)ModuleName);
        oprot.WriteFieldEnd();
        field.Name = "direction";
        field.Type = TType.I32;
        field.ID = 3;
        oprot.WriteFieldBegin(field);
        oprot.WriteI32((int)Direction);
        oprot.WriteFieldEnd();
        field.Name = "orgId";
        field.Type = TType.I32;
        field.ID = 4;
        oprot.WriteFieldBegin(field);
        oprot.WriteI32(OrgId);
        oprot.WriteFieldEnd();
        field.Name = "userId";
        field.Type = TType.String;
        field.ID = 5;
        oprot.WriteFieldBegin(field);
        oprot.WriteString(UserId);
        oprot.WriteFieldEnd();
        field.Name = "userLoginName";
        field.Type = TType.String;
        field.ID = 6;
        oprot.WriteFieldBegin(field);
        oprot.WriteString(UserLoginName);
        oprot.WriteFieldEnd();
        field.Name = "userRealName";
        field.Type = TType.String;
        field.ID = 7;
        oprot.WriteFieldBegin(field);
        oprot.WriteString(UserRealName);
        oprot.WriteFieldEnd();
        field.Name = "userIp";
        field.Type = TType.String;
        field.ID = 8;
        oprot.WriteFieldBegin(field);
        oprot.WriteString(UserIp);
        oprot.WriteFieldEnd();
        field.Name = "timeStarted";
        field.Type = TType.I64;
        field.ID = 9;
        oprot.WriteFieldBegin(field);
        oprot.WriteI64(TimeStarted);
        oprot.WriteFieldEnd();
        if (__isset.timeEnded) {
          field.Name = "timeEnded";
          field.Type = TType.I64;
          field.ID = 10;
          oprot.WriteFieldBegin(field);
          oprot.WriteI64(TimeEnded);
          oprot.WriteFieldEnd();
        }
        field.Name = "currentBytes";
        field.Type = TType.I64;
        field.ID = 11;
        oprot.WriteFieldBegin(field);
        oprot.WriteI64(CurrentBytes);
        oprot.WriteFieldEnd();
        field.Name = "totalBytes";
        field.Type = TType.I64;
        field.ID = 12;
        oprot.WriteFieldBegin(field);
        oprot.WriteI64(TotalBytes);
        oprot.WriteFieldEnd();
        field.Name = "fileId";
        field.Type = TType.String;
        field.ID = 13;
        oprot.WriteFieldBegin(field);
        oprot.WriteString(FileId);
        oprot.WriteFieldEnd();
        field.Name = "fileName";
        field.Type = TType.String;
        field.ID = 14;
        oprot.WriteFieldBegin(field);
        oprot.WriteString(FileName);
        oprot.WriteFieldEnd();
        field.Name = "folderId";
        field.Type = TType.String;
        field.ID = 15;
        oprot.WriteFieldBegin(field);
        oprot.WriteString(FolderId);
        oprot.WriteFieldEnd();
        field.Name = "folderName";
        field.Type = TType.String;
        field.ID = 16;
        oprot.WriteFieldBegin(field);
        oprot.WriteString(FolderName);
        oprot.WriteFieldEnd();
        field.Name = "folderPath";
        field.Type = TType.String;
        field.ID = 17;
        oprot.WriteFieldBegin(field);
        oprot.WriteString(FolderPath);
        oprot.WriteFieldEnd();
        field.Name = "folderType";
        field.Type = TType.I32;
        field.ID = 18;
        oprot.WriteFieldBegin(field);
        oprot.WriteI32(FolderType);
        oprot.WriteFieldEnd();
        field.Name = "transferRate";
        field.Type = TType.I64;
        field.ID = 19;
        oprot.WriteFieldBegin(field);
        oprot.WriteI64(TransferRate);
        oprot.WriteFieldEnd();
        field.Name = "transferStatus";
        field.Type = TType.I32;
        field.ID = 20;
        oprot.WriteFieldBegin(field);
        oprot.WriteI32((int)TransferStatus);
        oprot.WriteFieldEnd();
        field.Name = "agentBrand";
        field.Type = TType.String;
        field.ID = 21;
        oprot.WriteFieldBegin(field);
        oprot.WriteString(AgentBrand);
        oprot.WriteFieldEnd();
        field.Name = "agentVersion";
        field.Type = TType.String;
        field.ID = 22;
        oprot.WriteFieldBegin(field);
        oprot.WriteString(AgentVersion);
        oprot.WriteFieldEnd();
        field.Name = "integrityVerified";
        field.Type = TType.Bool;
        field.ID = 23;
        oprot.WriteFieldBegin(field);
        oprot.WriteBool(IntegrityVerified);
        oprot.WriteFieldEnd();
        if (StatusMessage != null && __isset.statusMessage) {
          field.Name = "statusMessage";
          field.Type = TType.String;
          field.ID = 24;
          oprot.WriteFieldBegin(field);
          oprot.WriteString(StatusMessage);
          oprot.WriteFieldEnd();
        }
        if (__isset.errorCode) {
          field.Name = "errorCode";
          field.Type = TType.I32;
          field.ID = 25;
          oprot.WriteFieldBegin(field);
          oprot.WriteI32(ErrorCode);
          oprot.WriteFieldEnd();
        }
        oprot.WriteFieldStop();
        oprot.WriteStructEnd();
      }
      finally
      {
        oprot.DecrementRecursionDepth();
      }
    }

    public override string ToString() {
      StringBuilder __sb = new StringBuilder("XferStatusThrift(");
      __sb.Append(", NodeNum: ");
      __sb.Append(NodeNum);
      __sb.Append(", ModuleName: ");
      __sb.Append(ModuleName);
      __sb.Append(", Direction: ");
      __sb.Append(Direction);
      __sb.Append(", OrgId: ");
      __sb.Append(OrgId);
      __sb.Append(", UserId: ");
      __sb.Append(UserId);
      __sb.Append(", UserLoginName: ");
      __sb.Append(UserLoginName);
      __sb.Append(", UserRealName: ");
      __sb.Append(UserRealName);
      __sb.Append(", UserIp: ");
      __sb.Append(UserIp);
      __sb.Append(", TimeStarted: ");
      __sb.Append(TimeStarted);
      if (__isset.timeEnded) {
        __sb.Append(", TimeEnded: ");
        __sb.Append(TimeEnded);
      }
      __sb.Append(", CurrentBytes: ");
      __sb.Append(CurrentBytes);
      __sb.Append(", TotalBytes: ");
      __sb.Append(TotalBytes);
      __sb.Append(", FileId: ");
      __sb.Append(FileId);
      __sb.Append(", FileName: ");
      __sb.Append(FileName);
      __sb.Append(", FolderId: ");
      __sb.Append(FolderId);
      __sb.Append(", FolderName: ");
      __sb.Append(FolderName);
      __sb.Append(", FolderPath: ");
      __sb.Append(FolderPath);
      __sb.Append(", FolderType: ");
      __sb.Append(FolderType);
      __sb.Append(", TransferRate: ");
      __sb.Append(TransferRate);
      __sb.Append(", TransferStatus: ");
      __sb.Append(TransferStatus);
      __sb.Append(", AgentBrand: ");
      __sb.Append(AgentBrand);
      __sb.Append(", AgentVersion: ");
      __sb.Append(AgentVersion);
      __sb.Append(", IntegrityVerified: ");
      __sb.Append(IntegrityVerified);
      if (StatusMessage != null && __isset.statusMessage) {
        __sb.Append(", StatusMessage: ");
        __sb.Append(StatusMessage);
      }
      if (__isset.errorCode) {
        __sb.Append(", ErrorCode: ");
        __sb.Append(ErrorCode);
      }
      __sb.Append(")");
      return __sb.ToString();
    }

  }

}
