/*
 * Carries the key-rotation status of one organization and serializes it with the Thrift protocol.
 * OrgId and State are the required fields 1 and 2, and EstimateDetails and RotationDetails are the
 * optional struct fields 3 and 4, whose setters raise flags in __isset. Read fills the object from
 * a protocol stream and rejects input that lacks a required field. Write always emits the required
 * fields, and emits each optional struct only when it is non-null and flagged. The nested detail
 * classes are read and written through their own Read and Write, inside this struct's field.
 */
using System.Text;
using Thrift.Protocol;

namespace ValvoVex.KeyManagementService.Api
{
    [global::System.Serializable]
    public class KeyRotationResponse : TBase
    {
        public int OrgId { get; set; }

        /// <summary>
        /// State is read as a raw 32-bit integer and cast, so a value with no matching enum member
        /// is still accepted.
        /// </summary>
        public KeyRotationResponseState State { get; set; }

        private KeyRotationResponseEstimateDetails _estimateDetails;

        public KeyRotationResponseEstimateDetails EstimateDetails
        {
            get
            {
                return _estimateDetails;
            }
            set
            {
                // Assigning a value marks the field as present even when that value is null. Write
                // and ToString also test for null, so a null assignment still leaves the field
                // out.
                __isset.estimateDetails = true;
                _estimateDetails = value;
            }
        }

        private KeyRotationResponseRotationDetails _rotationDetails;

        public KeyRotationResponseRotationDetails RotationDetails
        {
            get
            {
                return _rotationDetails;
            }
            set
            {
                __isset.rotationDetails = true;
                _rotationDetails = value;
            }
        }

        /// <summary>
        /// These are public, mutable flags: clearing one by hand suppresses the matching optional
        /// struct on Write, even while a value is held.
        /// </summary>
        public Isset __isset;

        public KeyRotationResponse()
        {
        }

        /// <summary>
        /// Sets only the two required fields; both optional details stay null and their flags stay
        /// false.
        /// </summary>
        public KeyRotationResponse(int orgId, KeyRotationResponseState state) : this()
        {
            OrgId = orgId;
            State = state;
        }

        public void Read(TProtocol iprot)
        {
            // Depth is raised before reading and lowered in finally, so nested Read calls for the
            // detail structs are counted, and an exception still restores the depth.
            iprot.IncrementRecursionDepth();
            try
            {
                // These local flags record which required fields appeared, and they are checked
                // only after the stop marker is reached.
                bool isset_orgId = false;
                bool isset_state = false;
                TField field;
                iprot.ReadStructBegin();
                while (true)
                {
                    field = iprot.ReadFieldBegin();
                    // A stop marker ends the struct; until it arrives, fields may come in any
                    // order.
                    if (field.Type == TType.Stop)
                    {
                        break;
                    }

                    switch (field.ID)
                    {
                        case 1:
                            // A field with the expected id but a different wire type is skipped
                            // rather than read. Its required flag then stays false, and the check
                            // after the loop throws.
                            if (field.Type == TType.I32)
                            {
                                OrgId = iprot.ReadI32();
                                isset_orgId = true;
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        case 2:
                            if (field.Type == TType.I32)
                            {
                                State = (KeyRotationResponseState)iprot.ReadI32();
                                isset_state = true;
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        case 3:
                            if (field.Type == TType.Struct)
                            {
                                // A fresh detail object replaces any previous one, and the setter
                                // marks it as present.
                                EstimateDetails = new KeyRotationResponseEstimateDetails();
                                EstimateDetails.Read(iprot);
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        case 4:
                            if (field.Type == TType.Struct)
                            {
                                RotationDetails = new KeyRotationResponseRotationDetails();
                                RotationDetails.Read(iprot);
                            }
                            else
                            {
                                TProtocolUtil.Skip(iprot, field.Type);
                            }
                            break;
                        // Unknown ids are skipped, so a stream from a sender that adds extra
                        // fields can still be read.
                        default:
                            TProtocolUtil.Skip(iprot, field.Type);
                            break;
                    }

                    iprot.ReadFieldEnd();
                }

                iprot.ReadStructEnd();
                // Example: a stream holding only field 1 followed by stop passes this check, but
                // leaves isset_state false, so the next check throws INVALID_DATA.
                if (!isset_orgId)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }

                if (!isset_state)
                {
                    throw new TProtocolException(TProtocolException.INVALID_DATA);
                }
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
                TStruct struc = new TStruct("KeyRotationResponse");
                oprot.WriteStructBegin(struc);
                // One field descriptor is created and then updated for each later field, which
                // gives ids 1 to 4 in order.
                TField field = new TField { Name = "orgId", Type = TType.I32, ID = 1 };
                oprot.WriteFieldBegin(field);
                oprot.WriteI32(OrgId);
                oprot.WriteFieldEnd();
                field.Name = "state";
                field.Type = TType.I32;
                field.ID = 2;
                oprot.WriteFieldBegin(field);
                oprot.WriteI32((int)State);
                oprot.WriteFieldEnd();
                // Both conditions must hold: an optional struct that was assigned through the
                // setter and is non-null is written, and otherwise it is left out entirely.
                if (EstimateDetails != null && __isset.estimateDetails)
                {
                    field.Name = "estimateDetails";
                    field.Type = TType.Struct;
                    field.ID = 3;
                    oprot.WriteFieldBegin(field);
                    EstimateDetails.Write(oprot);
                    oprot.WriteFieldEnd();
                }

                if (RotationDetails != null && __isset.rotationDetails)
                {
                    field.Name = "rotationDetails";
                    field.Type = TType.Struct;
                    field.ID = 4;
                    oprot.WriteFieldBegin(field);
                    RotationDetails.Write(oprot);
                    oprot.WriteFieldEnd();
                }

                // The stop marker is what ends the field loop in Read on the receiving side.
                oprot.WriteFieldStop();
                oprot.WriteStructEnd();
            }
            finally
            {
                oprot.DecrementRecursionDepth();
            }
        }

        /// <summary>
        /// Generate a printable string representation of this object.
        /// </summary>
        /// <returns>A string.</returns>
        public override string ToString()
        {
            StringBuilder __sb = new StringBuilder("KeyRotationResponse(");
            __sb.Append(", OrgId: ");
            __sb.Append(OrgId);
            __sb.Append(", State: ");
            __sb.Append(State);
            // Optional parts appear only under the same conditions that Write uses.
            if (EstimateDetails != null && __isset.estimateDetails)
            {
                __sb.Append(", EstimateDetails: ");
                __sb.Append(EstimateDetails == null ? "<null>" : EstimateDetails.ToString());
            }

            if (RotationDetails != null && __isset.rotationDetails)
            {
                __sb.Append(", RotationDetails: ");
                __sb.Append(RotationDetails == null ? "<null>" : RotationDetails.ToString());
            }

            __sb.Append(")");
            return __sb.ToString();
        }

        /// <summary>
        /// The default value of this struct leaves both flags false, which matches a new response
        /// with no details.
        /// </summary>
        [global::System.Serializable]
        public struct Isset
        {
            public bool estimateDetails;
            public bool rotationDetails;
        }
    }
}
