using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Thrift;
using Thrift.Protocol;
using Thrift.Transport;

namespace ValvoVex.XferStatusServer.StatusApi {
  /// <summary>
  /// Status updates from the transfer modules: a transfer is started (Init), its byte count moves
  /// on (Update), its data is all sent (Complete) and it ends (End). Every call waits for the
  /// server's reply.
  /// </summary>
  public partial class XferStatusUpdateAPI {
    public interface ISync {
      void InitXferStatus(XferStatusInitThrift status);
      void UpdateXferStatus(long xferId, long currentBytes);
      void CompleteXferStatus(long xferId);
      void EndXferStatus(long xferId, string timeEnded, int errorCode, string statusMessage, bool integrityVerified);
    }

    public interface Iface : ISync {
    }

    public class Client : IDisposable, Iface {
      public Client(TProtocol prot) : this(prot, prot)
      {
      }

      public Client(TProtocol iprot, TProtocol oprot)
      {
        iprot_ = iprot;
        oprot_ = oprot;
      }

      protected TProtocol iprot_;
      protected TProtocol oprot_;
      protected int seqid_;

      public TProtocol InputProtocol
      {
        get { return iprot_; }
      }
      public TProtocol OutputProtocol
      {
        get { return oprot_; }
      }

      #region " IDisposable Support "
      private bool _IsDisposed;

      // IDisposable: the protocols' transports are closed.
      public void Dispose()
      {
        Dispose(true);
      }

      protected virtual void Dispose(bool disposing)
      {
        if (!_IsDisposed)
        {
          if (disposing)
          {
            if (iprot_ != null && iprot_.Transport.IsOpen)
            {
              iprot_.Transport.Close();
            }
            if (oprot_ != null && oprot_.Transport.IsOpen)
            {
              oprot_.Transport.Close();
            }
          }
        }
        _IsDisposed = true;
      }
      #endregion

      public void InitXferStatus(XferStatusInitThrift status)
      {
        send_InitXferStatus(status);
        recv_InitXferStatus();
      }

      public void send_InitXferStatus(XferStatusInitThrift status)
      {
        oprot_.WriteMessageBegin(new TMessage("InitXferStatus", TMessageType.Call, seqid_));
        InitXferStatus_args args = new InitXferStatus_args();
        args.Status = status;
        args.Write(oprot_);
        oprot_.WriteMessageEnd();
        oprot_.Transport.Flush();
      }

      public void recv_InitXferStatus()
      {
        ReadVoidReply(new InitXferStatus_result());
      }

      public void UpdateXferStatus(long xferId, long currentBytes)
      {
        send_UpdateXferStatus(xferId, currentBytes);
        recv_UpdateXferStatus();
      }

      public void send_UpdateXferStatus(long xferId, long currentBytes)
      {
        oprot_.WriteMessageBegin(new TMessage("UpdateXferStatus", TMessageType.Call, seqid_));
        UpdateXferStatus_args args = new UpdateXferStatus_args();
        args.XferId = xferId;
        args.CurrentBytes = currentBytes;
        args.Write(oprot_);
        oprot_.WriteMessageEnd();
        oprot_.Transport.Flush();
      }

      public void recv_UpdateXferStatus()
      {
        ReadVoidReply(new UpdateXferStatus_result());
      }

      public void CompleteXferStatus(long xferId)
      {
        send_CompleteXferStatus(xferId);
        recv_CompleteXferStatus();
      }

      public void send_CompleteXferStatus(long xferId)
      {
        oprot_.WriteMessageBegin(new TMessage("CompleteXferStatus", TMessageType.Call, seqid_));
        CompleteXferStatus_args args = new CompleteXferStatus_args();
        args.XferId = xferId;
        args.Write(oprot_);
        oprot_.WriteMessageEnd();
        oprot_.Transport.Flush();
      }

      public void recv_CompleteXferStatus()
      {
        ReadVoidReply(new CompleteXferStatus_result());
      }

      public void EndXferStatus(long xferId, string timeEnded, int errorCode, string statusMessage, bool integrityVerified)
      {
        send_EndXferStatus(xferId, timeEnded, errorCode, statusMessage, integrityVerified);
        recv_EndXferStatus();
      }

      public void send_EndXferStatus(long xferId, string timeEnded, int errorCode, string statusMessage, bool integrityVerified)
      {
        oprot_.WriteMessageBegin(new TMessage("EndXferStatus", TMessageType.Call, seqid_));
        EndXferStatus_args args = new EndXferStatus_args();
        args.XferId = xferId;
        args.TimeEnded = timeEnded;
        args.ErrorCode = errorCode;
        args.StatusMessage = statusMessage;
        args.IntegrityVerified = integrityVerified;
        args.Write(oprot_);
        oprot_.WriteMessageEnd();
        oprot_.Transport.Flush();
      }

      public void recv_EndXferStatus()
      {
        ReadVoidReply(new EndXferStatus_result());
      }

      private void ReadVoidReply(TBase result)
      {
        TMessage msg = iprot_.ReadMessageBegin();
        if (msg.Type == TMessageType.Exception) {
          TApplicationException x = TApplicationException.Read(iprot_);
          iprot_.ReadMessageEnd();
          throw x;
        }
        result.Read(iprot_);
        iprot_.ReadMessageEnd();
      }

    }
    public class Processor : TProcessor {
      public Processor(ISync iface)
      {
        iface_ = iface;
        processMap_["InitXferStatus"] = InitXferStatus_Process;
        processMap_["UpdateXferStatus"] = UpdateXferStatus_Process;
        processMap_["CompleteXferStatus"] = CompleteXferStatus_Process;
        processMap_["EndXferStatus"] = EndXferStatus_Process;
      }

      protected delegate void ProcessFunction(int seqid, TProtocol iprot, TProtocol oprot);
      private ISync iface_;
      protected Dictionary<string, ProcessFunction> processMap_ = new Dictionary<string, ProcessFunction>();

      public bool Process(TProtocol iprot, TProtocol oprot)
      {
        try
        {
          TMessage msg = iprot.ReadMessageBegin();
          ProcessFunction fn;
          processMap_.TryGetValue(msg.Name, out fn);
          if (fn == null) {
            TProtocolUtil.Skip(iprot, TType.Struct);
            iprot.ReadMessageEnd();
            TApplicationException x = new TApplicationException (TApplicationException.ExceptionType.UnknownMethod, "Invalid method name: '" + msg.Name + "'");
            oprot.WriteMessageBegin(new TMessage(msg.Name, TMessageType.Exception, msg.SeqID));
            x.Write(oprot);
            oprot.WriteMessageEnd();
            oprot.Transport.Flush();
            return true;
          }
          fn(msg.SeqID, iprot, oprot);
        }
        catch (IOException)
        {
          return false;
        }
        return true;
      }

      public void InitXferStatus_Process(int seqid, TProtocol iprot, TProtocol oprot)
      {
        InitXferStatus_args args = new InitXferStatus_args();
        args.Read(iprot);
        iprot.ReadMessageEnd();
        Run("InitXferStatus", seqid, oprot, new InitXferStatus_result(), () => iface_.InitXferStatus(args.Status));
      }

      public void UpdateXferStatus_Process(int seqid, TProtocol iprot, TProtocol oprot)
      {
        UpdateXferStatus_args args = new UpdateXferStatus_args();
        args.Read(iprot);
        iprot.ReadMessageEnd();
        Run("UpdateXferStatus", seqid, oprot, new UpdateXferStatus_result(), () => iface_.UpdateXferStatus(args.XferId, args.CurrentBytes));
      }

      public void CompleteXferStatus_Process(int seqid, TProtocol iprot, TProtocol oprot)
      {
        CompleteXferStatus_args args = new CompleteXferStatus_args();
        args.Read(iprot);
        iprot.ReadMessageEnd();
        Run("CompleteXferStatus", seqid, oprot, new CompleteXferStatus_result(), () => iface_.CompleteXferStatus(args.XferId));
      }

      public void EndXferStatus_Process(int seqid, TProtocol iprot, TProtocol oprot)
      {
        EndXferStatus_args args = new EndXferStatus_args();
        args.Read(iprot);
        iprot.ReadMessageEnd();
        Run("EndXferStatus", seqid, oprot, new EndXferStatus_result(), () => iface_.EndXferStatus(args.XferId, args.TimeEnded, args.ErrorCode, args.StatusMessage, args.IntegrityVerified));
      }

      /// <summary>
      /// Calls the handler and writes the reply; a handler failure goes back to the caller as an
      /// internal-error exception message.
      /// </summary>
      private static void Run(string name, int seqid, TProtocol oprot, TBase result, Action call)
      {
        try
        {
          call();
          oprot.WriteMessageBegin(new TMessage(name, TMessageType.Reply, seqid)); 
          result.Write(oprot);
        }
        catch (TTransportException)
        {
          throw;
        }
        catch (Exception ex)
        {
          Console.Error.WriteLine("Error occurred in processor:");
          Console.Error.WriteLine(ex.ToString());
          TApplicationException x = new TApplicationException(TApplicationException.ExceptionType.InternalError," Internal error.");
          oprot.WriteMessageBegin(new TMessage(name, TMessageType.Exception, seqid));
          x.Write(oprot);
        }
        oprot.WriteMessageEnd();
        oprot.Transport.Flush();
      }

    }


    #if !SILVERLIGHT
    [Serializable]
    #endif
    public partial class InitXferStatus_args : TBase
    {
      public XferStatusInitThrift Status { get; set; }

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
            if (field.ID == 1 && field.Type == TType.Struct) {
              Status = new XferStatusInitThrift();
              Status.Read(iprot);
            } else { 
              TProtocolUtil.Skip(iprot, field.Type);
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

      public void Write(TProtocol oprot) {
        oprot.IncrementRecursionDepth();
        try
        {
          oprot.WriteStructBegin(new TStruct("InitXferStatus_args"));
          if (Status != null) {
            oprot.WriteFieldBegin(new TField("status", TType.Struct, 1));
            Status.Write(oprot);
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
        return "InitXferStatus_args(Status: " + Status + ")";
      }

    }


    #if !SILVERLIGHT
    [Serializable]
    #endif
    public partial class UpdateXferStatus_args : TBase
    {
      public long XferId { get; set; }

      public long CurrentBytes { get; set; }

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
            if (field.ID == 1 && field.Type == TType.I64) {
              XferId = iprot.ReadI64();
            } else if (field.ID == 2 && field.Type == TType.I64) {
              CurrentBytes = iprot.ReadI64();
            } else { 
              TProtocolUtil.Skip(iprot, field.Type);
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

      public void Write(TProtocol oprot) {
        oprot.IncrementRecursionDepth();
        try
        {
          oprot.WriteStructBegin(new TStruct("UpdateXferStatus_args"));
          oprot.WriteFieldBegin(new TField("xferId", TType.I64, 1));
          oprot.WriteI64(XferId);
          oprot.WriteFieldEnd();
          oprot.WriteFieldBegin(new TField("currentBytes", TType.I64, 2));
          oprot.WriteI64(CurrentBytes);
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
        return "UpdateXferStatus_args(XferId: " + XferId + ", CurrentBytes: " + CurrentBytes + ")";
      }

    }


    #if !SILVERLIGHT
    [Serializable]
    #endif
    public partial class CompleteXferStatus_args : TBase
    {
      public long XferId { get; set; }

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
            if (field.ID == 1 && field.Type == TType.I64) {
              XferId = iprot.ReadI64();
            } else { 
              TProtocolUtil.Skip(iprot, field.Type);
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

      public void Write(TProtocol oprot) {
        oprot.IncrementRecursionDepth();
        try
        {
          oprot.WriteStructBegin(new TStruct("CompleteXferStatus_args"));
          oprot.WriteFieldBegin(new TField("xferId", TType.I64, 1));
          oprot.WriteI64(XferId);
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
        return "CompleteXferStatus_args(XferId: " + XferId + ")";
      }

    }


    #if !SILVERLIGHT
    [Serializable]
    #endif
    public partial class EndXferStatus_args : TBase
    {
      public long XferId { get; set; }

      public string TimeEnded { get; set; }

      public int ErrorCode { get; set; }

      public string StatusMessage { get; set; }

      public bool IntegrityVerified { get; set; }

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
                if (field.Type == TType.I64) {
                  XferId = iprot.ReadI64();
                } else { 
                  TProtocolUtil.Skip(iprot, field.Type);
                }
                break;
              case 2:
                if (field.Type == TType.String) {
                  TimeEnded = iprot.ReadString();
                } else { 
                  TProtocolUtil.Skip(iprot, field.Type);
                }
                break;
              case 3:
                if (field.Type == TType.I32) {
                  ErrorCode = iprot.ReadI32();
                } else { 
                  TProtocolUtil.Skip(iprot, field.Type);
                }
                break;
              case 4:
                if (field.Type == TType.String) {
                  StatusMessage = iprot.ReadString();
                } else { 
                  TProtocolUtil.Skip(iprot, field.Type);
                }
                break;
              case 5:
                if (field.Type == TType.Bool) {
                  IntegrityVerified = iprot.ReadBool();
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

      public void Write(TProtocol oprot) {
        oprot.IncrementRecursionDepth();
        try
        {
          oprot.WriteStructBegin(new TStruct("EndXferStatus_args"));
          oprot.WriteFieldBegin(new TField("xferId", TType.I64, 1));
          oprot.WriteI64(XferId);
          oprot.WriteFieldEnd();
          if (TimeEnded != null) {
            oprot.WriteFieldBegin(new TField("timeEnded", TType.String, 2));
            oprot.WriteString(TimeEnded);
            oprot.WriteFieldEnd();
          }
          oprot.WriteFieldBegin(new TField("errorCode", TType.I32, 3));
          oprot.WriteI32(ErrorCode);
          oprot.WriteFieldEnd();
          if (StatusMessage != null) {
            oprot.WriteFieldBegin(new TField("statusMessage", TType.String, 4));
            oprot.WriteString(StatusMessage);
            oprot.WriteFieldEnd();
          }
          oprot.WriteFieldBegin(new TField("integrityVerified", TType.Bool, 5));
          oprot.WriteBool(IntegrityVerified);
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
        return "EndXferStatus_args(XferId: " + XferId + ", TimeEnded: " + TimeEnded + ", ErrorCode: " + ErrorCode + ", StatusMessage: " + StatusMessage + ", IntegrityVerified: " + IntegrityVerified + ")";
      }

    }


    /// <summary>
    /// The reply of a void call: an empty struct.
    /// </summary>
    #if !SILVERLIGHT
    [Serializable]
    #endif
    public abstract class VoidResult : TBase
    {
      public void Read (TProtocol iprot)
      {
        TProtocolUtil.Skip(iprot, TType.Struct);
      }

      public void Write(TProtocol oprot) {
        oprot.WriteStructBegin(new TStruct(GetType().Name));
        oprot.WriteFieldStop();
        oprot.WriteStructEnd();
      }

      public override string ToString() {
        return GetType().Name + "()";
      }
    }

    public partial class InitXferStatus_result : VoidResult { }

    public partial class UpdateXferStatus_result : VoidResult { }

    public partial class CompleteXferStatus_result : VoidResult { }

    public partial class EndXferStatus_result : VoidResult { }

  }
}
