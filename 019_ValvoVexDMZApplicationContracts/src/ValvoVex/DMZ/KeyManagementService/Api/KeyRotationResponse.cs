/*
 * Carries the result of a key rotation request over a Thrift protocol. It holds three required
 * values (nodeId, orgId and state) and two optional nested detail structs, and each nested struct
 * has its own Read and Write. Read walks the incoming fields by ID, stores the ones whose wire
 * type matches, and skips unknown or mistyped fields. Only after the struct ends does it reject
 * the message if a required field never arrived. Write always sends the three required fields, and
 * sends each optional struct only when its __isset flag is on and the value is non-null. Only the
 * property setters turn those flags on, so assigning a detail property, even inside Read, is what
 * marks it for output.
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
  public class KeyRotationResponse : TBase
  {
    /// <summary>
    /// Backing fields for the two optional structs. Code reaches them through the properties so
    /// that the __isset flags stay in step with the values.
    /// </summary>
    private KeyRotationResponseEstimateDetails _estimateDetails;
    private KeyRotationResponseRotationDetails _rotationDetails;

    public int NodeId { get; set; }

    public int OrgId { get; set; }

    public KeyRotationResponseState State { get; set; }

    public KeyRotationResponseEstimateDetails EstimateDetails
    {
      get
      {
        return _estimateDetails;
      }
      set
      {
        // Any assignment turns the flag on, null included. Write still leaves the field out while
        // the value is null.
        __isset.estimateDetails = true;
        this._estimateDetails = value;
      }
    }

    public KeyRotationResponseRotationDetails RotationDetails
    {
      get
      {
        return _rotationDetails;
      }
      set
      {
        __isset.rotationDetails = true;
        this._rotationDetails = value;
      }
    }


    /// <summary>
    /// Presence flags exist for the optional fields only. The required int and enum fields need no
    /// flag because Write always sends them.
    /// </summary>
    public Isset __isset;
    [Serializable]
    public struct Isset {
      public bool estimateDetails;
      public bool rotationDetails;
    }

    public KeyRotationResponse() {
    }

    /// <summary>
    /// Sets only the required fields and leaves both detail structs null and unflagged, so Write
    /// sends exactly fields 1 to 3.
    /// </summary>
    public KeyRotationResponse(int nodeId, int orgId, KeyRotationResponseState state) : this() {
      this.NodeId = nodeId;
      this.OrgId = orgId;
      this.State = state;
    }

    public void Read (TProtocol iprot)
    {
      // Depth goes up here and comes down in the finally block, so the protocol's depth count
      // stays balanced even when a nested detail Read throws.
      iprot.IncrementRecursionDepth();
      try
      {
        bool isset_nodeId = false;
        bool isset_orgId = false;
        bool isset_state = false;
        TField field;
        iprot.ReadStructBegin();
        while (true)
        {
          field = iprot.ReadFieldBegin();
          // A Stop marker ends the struct. The loop exits before ReadFieldEnd because Stop has no
          // field body to close.
          if (field.Type == TType.Stop) { 
            break;
          }
          switch (field.ID)
          {
            case 1:
              if (field.Type == TType.I32) {
                // If the same field ID arrives twice, the later value overwrites the earlier one.
                NodeId = iprot.ReadI32();
                isset_nodeId = true;
              } else { 
                // A known ID with the wrong wire type is skipped rather than read. For example,
                // nodeId sent as a string leaves isset_nodeId false, and the check after the loop
                // then throws INVALID_DATA.
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 2:
              if (field.Type == TType.I32) {
                OrgId = iprot.ReadI32();
                isset_orgId = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 3:
              if (field.Type == TType.I32) {
                // The integer is cast straight to the enum, so a number with no named member is
                // kept as that plain number.
                State = (KeyRotationResponseState)iprot.ReadI32();
                isset_state = true;
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 4:
              if (field.Type == TType.Struct) {
                // Assigning through the property sets __isset.estimateDetails before the nested
                // struct reads its own fields from the same protocol.
                EstimateDetails = new KeyRotationResponseEstimateDetails();
                EstimateDetails.Read(iprot);
              } else { 
                TProtocolUtil.Skip(iprot, field.Type);
              }
              break;
            case 5:
              if (field.Type == TType.Struct) {
                RotationDetails = new KeyRotationResponseRotationDetails();
                RotationDetails.Read(iprot);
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
        // The required-field checks run only after the whole struct has been consumed, so the
        // order of fields on the wire does not matter.
        if (!isset_nodeId) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_orgId) {
          throw new TProtocolException(TProtocolException.INVALID_DATA);
        }
        if (!isset_state) {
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
        TStruct struc = new TStruct("KeyRotationResponse");
        oprot.WriteStructBegin(struc);
        // One field descriptor is reused, with its name, type and ID reset before each
        // WriteFieldBegin. Read matches on ID and type, so those must agree with its cases.
        TField field = new TField();
        field.Name = "nodeId";
        field.Type = TType.I32;
        field.ID = 1;
        oprot.WriteFieldBegin(field);
        oprot.WriteI32(NodeId);
        oprot.WriteFieldEnd();
        field.Name = "orgId";
        field.Type = TType.I32;
        field.ID = 2;
        oprot.WriteFieldBegin(field);
        oprot.WriteI32(OrgId);
        oprot.WriteFieldEnd();
        field.Name = "state";
        field.Type = TType.I32;
        field.ID = 3;
        oprot.WriteFieldBegin(field);
        oprot.WriteI32((int)State);
        oprot.WriteFieldEnd();
        // Both tests must pass. A flagged null is left out, and so is a non-null value whose
        // public flag was cleared by hand.
        if (EstimateDetails != null && __isset.estimateDetails) {
          field.Name = "estimateDetails";
          field.Type = TType.Struct;
          field.ID = 4;
          oprot.WriteFieldBegin(field);
          EstimateDetails.Write(oprot);
          oprot.WriteFieldEnd();
        }
        if (RotationDetails != null && __isset.rotationDetails) {
          field.Name = "rotationDetails";
          field.Type = TType.Struct;
          field.ID = 5;
          oprot.WriteFieldBegin(field);
          RotationDetails.Write(oprot);
          oprot.WriteFieldEnd();
        }
        // The Stop marker is what ends the reader's field loop on the other side.
        oprot.WriteFieldStop();
        oprot.WriteStructEnd();
      }
      finally
      {
        oprot.DecrementRecursionDepth();
      }
    }

    public override string ToString() {
      StringBuilder __sb = new StringBuilder("KeyRotationResponse(");
      __sb.Append(", NodeId: ");
      __sb.Append(NodeId);
      __sb.Append(", OrgId: ");
      __sb.Append(OrgId);
      __sb.Append(", State: ");
      __sb.Append(State);
      // Optional parts are shown under the same conditions that Write uses to send them.
      if (EstimateDetails != null && __isset.estimateDetails) {
        __sb.Append(", EstimateDetails: ");
        __sb.Append(EstimateDetails== null ? "<null>" : EstimateDetails.ToString());
      }
      if (RotationDetails != null && __isset.rotationDetails) {
        __sb.Append(", RotationDetails: ");
        __sb.Append(RotationDetails== null ? "<null>" : RotationDetails.ToString());
      }
      __sb.Append(")");
      return __sb.ToString();
    }

  }

}
