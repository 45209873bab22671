using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using Thrift;
using Thrift.Protocol;
using Thrift.Transport;

namespace ValvoVex.XferStatusServer.StatusApi {
  /// <summary>
  /// Status queries from the web applications: all transfers, or those of one organization.
  /// </summary>
  public partial class XferStatusReportingAPI {
    public interface ISync {
      XferStatusResponse GetXferStatusAll(XferStatusRequest request);
      XferStatusResponse GetXferStatusForOrg(int orgId, XferStatusRequest request);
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

      public XferStatusResponse GetXferStatusAll(XferStatusRequest request)
      {
        send_GetXferStatusAll(request);
        return recv_GetXferStatusAll();
      }

      public void send_GetXferStatusAll(XferStatusRequest request)
      {
        oprot_.WriteMessageBegin(new TMessage("GetXferStatusAll", TMessageType.Call, seqid_));
        GetXferStatusAll_args args = new GetXferStatusAll_args();
        args.Request = request;
        args.Write(oprot_);
        oprot_.WriteMessageEnd();
        oprot_.Transport.Flush();
      }

      public XferStatusResponse recv_GetXferStatusAll()
      {
        return ReadReply("GetXferStatusAll");
      }

      public XferStatusResponse GetXferStatusForOrg(int orgId, XferStatusRequest request)
      {
        send_GetXferStatusForOrg(orgId, request);
        return recv_GetXferStatusForOrg();
      }

      public void send_GetXferStatusForOrg(int orgId, XferStatusRequest request)
      {
        oprot_.WriteMessageBegin(new TMessage("GetXferStatusForOrg", TMessageType.Call, seqid_));
        GetXferStatusForOrg_args args = new GetXferStatusForOrg_args();
        args.OrgId = orgId;
        args.Request = request;
        args.Write(oprot_);
        oprot_.WriteMessageEnd();
        oprot_.Transport.Flush();
      }

      public XferStatusResponse recv_GetXferStatusForOrg()
      {
        return ReadReply("GetXferStatusForOrg");
      }

      private XferStatusResponse ReadReply(string name)
      {
        TMessage msg = iprot_.ReadMessageBegin();
        if (msg.Type == TMessageType.Exception) {
          TApplicationException x = TApplicationException.Read(iprot_);
          iprot_.ReadMessageEnd();
          throw x;
        }
        XferStatusResponse_result result = new XferStatusResponse_result();
        result.Read(iprot_);
        iprot_.ReadMessageEnd();
        if (result.Success != null) {
          return result.Success;
        }
        throw new TApplicationException(TApplicationException.ExceptionType.MissingResult, name + " failed: unknown result");
      }

    }
    public class Processor : TProcessor {
      public Processor(ISync iface)
      {
        iface_ = iface;
        processMap_["GetXferStatusAll"] = GetXferStatusAll_Process;
        processMap_["GetXferStatusForOrg"] = GetXferStatusForOrg_Process;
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

      public void GetXferStatusAll_Process(int seqid, TProtocol iprot, TProtocol oprot)
      {
        GetXferStatusAll_args args = new GetXferStatusAll_args();
        args.Read(iprot);
        iprot.ReadMessageEnd();
        Run("GetXferStatusAll", seqid, oprot, () => iface_.GetXferStatusAll(args.Request));
      }

      public void GetXferStatusForOrg_Process(int seqid, TProtocol iprot, TProtocol oprot)
      {
        GetXferStatusForOrg_args args = new GetXferStatusForOrg_args();
        args.Read(iprot);
        iprot.ReadMessageEnd();
        Run("GetXferStatusForOrg", seqid, oprot, () => iface_.GetXferStatusForOrg(args.OrgId, args.Request));
      }

      /// <summary>
      /// Calls the handler and writes its response; a handler failure goes back to the caller as
      /// an internal-error exception message.
      /// </summary>
      private static void Run(string name, int seqid, TProtocol oprot, Func<XferStatusResponse> call)
      {
        XferStatusResponse_result result = new XferStatusResponse_result();
        try
        {
          result.Success = call();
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
    public partial class GetXferStatusAll_args : TBase
    {
      public XferStatusRequest Request { get; set; }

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
              Request = new XferStatusRequest();
              Request.Read(iprot);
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
          oprot.WriteStructBegin(new TStruct("GetXferStatusAll_args"));
          if (Request != null) {
            oprot.WriteFieldBegin(new TField("request", TType.Struct, 1));
            Request.Write(oprot);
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
        return "GetXferStatusAll_args(Request: " + Request + ")";
      }

    }


    #if !SILVERLIGHT
    [Serializable]
    #endif
    public partial class GetXferStatusForOrg_args : TBase
    {
      public int OrgId { get; set; }

      public XferStatusRequest Request { get; set; }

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
            if (field.ID == 1 && field.Type == TType.I32) {
              OrgId = iprot.ReadI32();
            } else if (field.ID == 2 && field.Type == TType.Struct) {
              Request = new XferStatusRequest();
              Request.Read(iprot);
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
          oprot.WriteStructBegin(new TStruct("GetXferStatusForOrg_args"));
          oprot.WriteFieldBegin(new TField("orgId", TType.I32, 1));
          oprot.WriteI32(OrgId);
          oprot.WriteFieldEnd();
          if (Request != null) {
            oprot.WriteFieldBegin(new TField("request", TType.Struct, 2));
            Request.Write(oprot);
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
        return "GetXferStatusForOrg_args(OrgId: " + OrgId + ", Request: " + Request + ")";
      }

    }


    /// <summary>
    /// The reply of both calls: field 0 holds the response.
    /// </summary>
    #if !SILVERLIGHT
    [Serializable]
    #endif
    public partial class XferStatusResponse_result : TBase
    {
      public XferStatusResponse Success { get; set; }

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
            if (field.ID == 0 && field.Type == TType.Struct) {
              Success = new XferStatusResponse();
              Success.Read(iprot);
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
          oprot.WriteStructBegin(new TStruct("XferStatusResponse_result"));
          if (Success != null) {
            oprot.WriteFieldBegin(new TField("Success", TType.Struct, 0));
            Success.Write(oprot);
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
        return "XferStatusResponse_result(Success: " + Success + ")";
      }

    }

  }
}
