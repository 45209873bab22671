/*
 * Models one RADIUS packet: a code, an identifier, a 16-byte authenticator and a list of
 * type-length-value attributes, with conversion to and from the wire format. The shared secret set
 * through SetSecret is used by the password hiding in EncryptOrDecryptPassword and by the
 * response-authenticator check. Both of those also read the current authenticator, so the secret
 * and authenticator must be in place before either is called. ToBytes computes the length field
 * from the attributes, while FromBytes rebuilds every field and also splits Vendor-Specific
 * attributes into vendor id, type and value. Lookup helpers return the first matching attribute.
 */
using System.Collections;
using System.Security.Cryptography;
using ValvoVex.Crypto;


namespace ValvoVex.Net.Radius
{
    public class RadiusPacket 
    {
        /// <summary>
        /// All string and byte conversions here, including secrets, user names and passwords, use
        /// UTF-8.
        /// </summary>
        private static System.Text.Encoding encoding = System.Text.Encoding.UTF8;

        /// RadiusPacket codes 
        public const byte RadiusCode_AccessRequest = 0x01;
        public const byte RadiusCode_AccessAccept  = 0x02;
        public const byte RadiusCode_AccessReject  = 0x03;

        /// RadiusPacket attribute types 
        public const byte AttrType_UserName     = 0x01;
        public const byte AttrType_UserPassword = 0x02;
        public const byte AttrType_VendorSpecific = 0x1a;

        // Vendor specific attribute types 
        public const int VendorID_ZenbeZo = 1273;


        // RadiusPacket code
        private byte       m_Code;

        // RadiusPacket identifier 
        private byte       m_Identifier;

        // RadiusPacket authenticator
        private byte[ ]    m_Authenticator;

        // RadiusPacket attribute(s)
        private ArrayList  m_Attributes;

        // Shared secret between this object and the radius server
        private byte[] m_Secret;
      

        /// <summary>
        /// Constructor of the RadiusPacket class
        /// </summary>
        public RadiusPacket()
        {
            m_Attributes = new System.Collections.ArrayList();
        }


        /// <summary>
        /// Constructor of the RadiusPacket class
        /// </summary>
        public RadiusPacket(RadiusPacket reqPacket)
        {
            m_Attributes = new System.Collections.ArrayList();
            // Only the identifier is copied; code, authenticator and attributes start empty.
            Identifier = reqPacket.Identifier; 
        }


        // license key for the hash implementation
        private string mclickey()
        {
            // The returned string is handed to the hash constructor in
            // ComputeResponseAuthenticator and EncryptOrDecryptPassword.
            return "LICENSE-KEY-PLACEHOLDER";
        }


        /// <summary>
        /// Gets or sets the RadiusPacket.Code
        /// </summary>
        /// <value>the RadiusPacket.Code</value>
        public byte Code
        {
            get
            {
                return m_Code;
            }
            set
            {
                m_Code = value;
            }
        }


        /// <summary>
        /// Gets or sets the RadiusPacket.Identifier
        /// </summary>
        /// <value>the RadiusPacket.Identifier</value>
        public byte Identifier
        {
            get
            {
                return m_Identifier;
            }
            set
            {
                m_Identifier = value;
            }
        }


        /// <summary>
        /// Gets or sets the RadiusPacket.Authenticator
        /// </summary>
        /// <value>the RadiusPacket.Authenticator</value>
        public byte[] Authenticator
        {
            get
            {
                return m_Authenticator;
            }
            set
            {
                m_Authenticator = value;
            }
        }


        /// <summary>
        /// Gets the RadiusPacket.Attributes
        /// </summary>
        /// <value>the RadiusPacket.Attributes</value>
        public ArrayList Attributes
        {
            get
            {
                return m_Attributes;
            }
        }


        //----------------------------------------------

        public void SetSecret(byte[] arySecret)
        {
            // The array reference is stored as given, so later changes to the caller's array
            // change the secret.
            m_Secret = arySecret;
        }


        public void SetSecret(string strSecret)
        {
            SetSecret(StringToByteArray(strSecret));
        }


        public byte[] GetSecret()
        {
            return m_Secret;
        }


        public static byte[] StringToByteArray(string strValue)
        {
            return encoding.GetBytes(strValue);
        }


        public static string ByteArrayToString(byte[] bytes, int start, int nbytes)
        {
            return encoding.GetString(bytes, start, nbytes);
        }


        public static string ByteArrayToString(byte[] bytes)
        {
            return encoding.GetString(bytes);
        }


        public static string ByteArrayToHexString(byte[] bytes)
        {
            string	strHex = "";

            for (int i = 0; i < bytes.Length; i++)
            {
                // Each byte becomes two lowercase hex digits and a space, so {0x0A, 0xFF} gives
                // "0a ff ".
                strHex += string.Format("{0:x2} ", bytes[i]);
            }
            return strHex;
        }


        public override string ToString()
        {
            // Produces the single-line hex dump that RadiusClient stores as LastRequest and
            // LastResponse; it reads Authenticator, which must be set.
            string desc = string.Format("Code {0:x2} ", Code);
            desc += string.Format("id {0:x2} Authen ", Identifier);
            for (int i = 0; i < Authenticator.Length; i++)
            {
                desc += string.Format("{0:x2}", Authenticator[i]);
            }

            for (int nAttr = 0; nAttr < m_Attributes.Count; nAttr++)
            {
                RadiusAttribute attr = (RadiusAttribute)m_Attributes[nAttr];
                desc += string.Format("  Attr {0}: ", nAttr);
                desc += string.Format("Type {0:x2} ", attr.AttrType);

                for (int nAttrByte = 0; nAttrByte < attr.AttrValue.Length; nAttrByte++)
                {
                    desc += string.Format("{0:x2}", attr.AttrValue[nAttrByte]);
                }
            }

            return desc;
        }


        public bool FromBytes(byte[] bytes)
        {
            bool	bSuccess = true;
            int     nbytes = bytes.Length;

            // 20 bytes is the fixed header: code, identifier, two length bytes and the 16-byte
            // authenticator.
            if (nbytes < 20) 
            {
                return false;
            }
                
            // The big-endian length field bounds parsing, e.g. bytes 01 2C give 300; bytes
            // received beyond it are ignored, while a datagram shorter than it is rejected.
            int nLengthTotal = bytes[2] * 256 + bytes[3];
            if (nbytes < nLengthTotal) 
            {
                return false;
            }

            Code          = bytes[0];
            Identifier    = bytes[1];
            Authenticator = new byte[16];
            System.Array.Copy(bytes, 4, Authenticator, 0, 16);
            m_Attributes  = new ArrayList();

            int byte_position = 20;

            // add the attributes
            while ((byte_position + 1) < nLengthTotal)
            {
                int attrLengthTotal   = bytes[byte_position + 1];
                int attrLengthPayload = attrLengthTotal - 2;

                // A length below 2 would not advance byte_position past the attribute, so the
                // parse ends as a failure.
                if (attrLengthTotal<2)
                {
                    return false;
                }

                // An attribute that runs past the declared total is not added; position still
                // advances by its length, which then ends the loop.
                if ( (byte_position + attrLengthTotal) <= nLengthTotal )
                {
                    RadiusAttribute attribute = new RadiusAttribute();

                    attribute.AttrType = bytes[byte_position];
                    attribute.AttrValue = new byte[attrLengthPayload];
                    System.Array.Copy(bytes, byte_position + 2, attribute.AttrValue, 0, attrLengthPayload);
                
					if (attribute.AttrType==AttrType_VendorSpecific)
					{
						// Vendor-Specific layout is a 4-byte big-endian vendor id, a type byte, a
						// length byte counting itself and the type byte, then the value. E.g.
						// bytes 00 00 01 02 05 04 AA BB give id 258, type 5 and vendor value AA
						// BB.
						if (attribute.AttrValue.Length>=7)
						{
							attribute.AttrVendorID		= (attribute.AttrValue[0]<<24) + (attribute.AttrValue[1]<<16) + (attribute.AttrValue[2]<<8) + attribute.AttrValue[3];
							attribute.AttrVendorType	= attribute.AttrValue[4];
							byte attrLenRemaining = attribute.AttrValue[5];
							if (attrLenRemaining<2 || attrLenRemaining-2 > attribute.AttrValue.Length-6)
							{
								// A malformed vendor part makes the result false, but the
								// attribute is still added and parsing continues.
								bSuccess = false;
							}
							else
							{
								attribute.AttrVendorValue = new byte[attrLenRemaining-2];
								System.Array.Copy(attribute.AttrValue, 6, attribute.AttrVendorValue, 0, attrLenRemaining-2);
							}
						}
						else
						{
							bSuccess = false;
						}
					}
                    m_Attributes.Add(attribute);
                }
                byte_position += attrLengthTotal;
            }
            return bSuccess;
        }


        public byte[] ToBytes()
        {
            // counting packet length
            int nPacketLength = 20; // RadiusPacket + Authenticator
            for (int nAttr = 0; nAttr < m_Attributes.Count; nAttr++)
            {
                // Each attribute adds 2 bytes for type and length plus its value.
                int nAttrLength = 2 + ((RadiusAttribute)m_Attributes[nAttr]).AttrValue.Length;
                nPacketLength += nAttrLength;
            }

            // RadiusPacket header
            byte[] bytes = new byte[nPacketLength];
            bytes [ 0] = Code;
            bytes [ 1] = Identifier;
            // Big-endian length: 300 gives 0x01 then 0x2C.
            bytes [ 2] = (byte)(nPacketLength / 256);
            bytes [ 3] = (byte)(nPacketLength % 256);
            // Authenticator must be non-null here, which is why ComputeResponseAuthenticator fills
            // in zeros when it is missing.
            Authenticator.CopyTo (bytes, 4);

            // RadiusPacket attributes
            int nPos = 20;
            for (int nAttr = 0; nAttr < m_Attributes.Count; nAttr++)
            {
                bytes [ nPos ] = ((RadiusAttribute)m_Attributes[nAttr]).AttrType;
                int nAttrLength = 2 + ((RadiusAttribute)m_Attributes[nAttr]).AttrValue.Length;
                bytes [ nPos + 1] = (byte)nAttrLength;
                ((RadiusAttribute)m_Attributes[nAttr]).AttrValue.CopyTo((byte[])bytes, nPos + 2);
                nPos = nPos + nAttrLength;
            } // for (int nAttr = 0; nAttr < m_Attributes.Count; nAttr++)

            return bytes;
        } // public byte[] ToBytes()

        public void CreateRequestAuthenticator()
        {
            // The request authenticator is 16 random bytes; ToBytes and the password hiding both
            // read it, so this must run before them.
            RNGCryptoServiceProvider cryptoRNG = new RNGCryptoServiceProvider();
            Authenticator = new byte[16];
            cryptoRNG.GetBytes (Authenticator);
        } // public void CreateRequestAuthenticator


        public byte[] ComputeResponseAuthenticator(byte[] RequestAuthenticator)
        {
            if (m_Authenticator == null)
            {
                m_Authenticator = new byte[16];
            }

            // The packet is serialized as it stands, its bytes 4..19 are replaced by the request
            // authenticator, and the secret is appended. The hash therefore covers code,
            // identifier, length, request authenticator, attributes and secret, in that order.
            byte[] bytes = ToBytes();
            byte[] bytes2 = new byte[ bytes.Length + m_Secret.Length];
            bytes.CopyTo(bytes2, 0);
            for (int i=0; i<RequestAuthenticator.Length; i++)
            {
                bytes2 [i+4] = RequestAuthenticator[i];
            }
            m_Secret.CopyTo (bytes2, bytes.Length);
            Md5ValvoVexCrypto md5 = new Md5ValvoVexCrypto(mclickey());
            return md5.ComputeHash (bytes2, 0, bytes2.Length);
        } // public byte[] ComputeResponseAuthenticator


        public void CreateResponseAuthenticator(byte[] RequestAuthenticator)
        {
            // The hash covers the attributes, so for a response this belongs after every attribute
            // has been added.
            Authenticator = ComputeResponseAuthenticator(RequestAuthenticator);
        } // public void CreateResponseAuthenticator


        public bool IsValidResponse(byte[] RequestAuthenticator) 
        {
            bool valid = true;
            // Every byte is compared against the stored authenticator; any difference or length
            // mismatch gives false, which QueryRadius turns into a retry.
            byte[] expectedResponseAuthenticator = ComputeResponseAuthenticator(RequestAuthenticator);
                
            if (expectedResponseAuthenticator.Length != m_Authenticator.Length)
            {
                valid = false;
            }
            else
            {
                for (int i=0; i<expectedResponseAuthenticator.Length; i++)
                {
                    if ( expectedResponseAuthenticator[i] != m_Authenticator[i] )
                    {
                        valid = false;
                    }
                }
            }
            return valid;
        } // public bool IsValidResponse


        public bool GetAttrByType(byte Type, ref byte[] Result)
        {
            // Only the first attribute of that type is returned, as the attribute's own array.
            Result = null;

            for (int i = 0; i < m_Attributes.Count; i++)
            {
                if( ((RadiusAttribute)m_Attributes[i]).AttrType == Type )
                {
                    RadiusAttribute attr = (RadiusAttribute)m_Attributes[i];
                    Result = attr.AttrValue;
                    return true;
                }
            }
            return false;
        } // public bool GetAttrByType


        public bool GetAttrByType(byte Type, ref string Result)
        {
            byte[] ary = null;
            bool bSuccess = GetAttrByType (Type, ref ary);
            // An absent attribute yields an empty string.
            Result = "";
            if (bSuccess)
            {
                Result = ByteArrayToString(ary);
            }
            return bSuccess;
        } // public bool GetAttrByType


        public bool GetAttrByType(byte Type, ref int Result)
        {
            byte[] ary = null;
            // Gives -1 when absent; otherwise the bytes are read big-endian, so 01 02 gives 258,
            // and values longer than four bytes wrap in int arithmetic.
            Result = -1;
            bool bSuccess = GetAttrByType (Type, ref ary);
            if (bSuccess)
            {
                Result = 0;
                for (int i=0; i<ary.Length; i++)
                {
                    Result = 256 * Result + ary[i];
                }
            }
            return bSuccess;
        } // public bool GetAttrByType


        public bool GetVendorAttr(int VendorID, byte VendorType, ref byte[] Result)
        {
            bool bSuccess = false;

            // Matching is done on AttrVendorID and AttrVendorType; the first Vendor-Specific
            // attribute with that id and type and a parsed vendor value wins.
            for (int i = 0; i < m_Attributes.Count; i++)
            {
                if( ((RadiusAttribute)m_Attributes[i]).AttrType == AttrType_VendorSpecific )
                {
                    RadiusAttribute attr = (RadiusAttribute)m_Attributes[i];
                    if (attr.AttrVendorID==VendorID && attr.AttrVendorType==VendorType && attr.AttrVendorValue!=null)
                    {
                        Result = attr.AttrVendorValue;
                        bSuccess = true;
                        break;
                    }
                }
            }

            if (!bSuccess)
            {
                Result = null;
            }

            return bSuccess;
        } // public bool GetVendorAttr


        public bool GetVendorAttr(int VendorID, byte VendorType, ref string Result)
        {
            byte[] ary = null;
            bool bSuccess = GetVendorAttr(VendorID, VendorType, ref ary);
            if (bSuccess)
            {
                Result = ByteArrayToString(ary);
            }
            else
            {
                Result = "";
            }
            return bSuccess;
        } // public bool GetVendorAttr


        public void AddAttribute(RadiusAttribute Attribute)
        {
            m_Attributes.Add(Attribute);
        } // public void AddAttribute


        public void AddAttribute(byte Type, byte[] ary)
        {
            m_Attributes.Add(new RadiusAttribute(Type, ary));
        } // public void AddAttribute


        public void AddAttribute(byte Type, string strValue)
        {
            byte[] ary = StringToByteArray(strValue);
            AddAttribute(Type, ary);
        } // public void AddAttribute


        /// <summary>
        /// Ecryption/Decyption for password computation
        /// </summary>
        public byte[] EncryptOrDecryptPassword(byte[] paddedPW, bool bEncrypt)
        {
            // Ecryption/Decyption for password computation

            const int md5hash_len = 16;
            // paddedPW must be a nonzero multiple of 16 bytes; the first block is read
            // unconditionally and only whole 16-byte blocks are processed.
            int       pwlen       = paddedPW.Length;
			
            // Generate first hash
            byte[] tmpAry = new byte[m_Secret.Length + md5hash_len];
            m_Secret.CopyTo(tmpAry, 0);
            m_Authenticator.CopyTo(tmpAry, m_Secret.Length);
			
            HashAlgorithm hash = new Md5ValvoVexCrypto(mclickey());
            byte[] hashBytes = hash.ComputeHash(tmpAry);
			
            byte[] ecrBytes = new byte[paddedPW.Length];
			
            // First basic conversion with parity
            for (int b=0; b<md5hash_len; b++) 
            {
                ecrBytes[b] = (byte)(paddedPW[b] ^ hashBytes[b]);
            }
			
            // Number of blocks after the first: 32 bytes gives one more iteration, while 16 gives
            // none.
            int i = (pwlen / md5hash_len) - 1;
            for (int bufIndex=1; bufIndex <= i; ++bufIndex) 
            {
                byte[] lastHash = new byte[m_Secret.Length + md5hash_len];
                m_Secret.CopyTo(lastHash, 0);
                // When hiding, the previous ciphertext is the output just written to ecrBytes;
                // when revealing, it is the input itself. Both directions therefore chain on the
                // same ciphertext, so one routine serves both.
                if (bEncrypt)
                    System.Array.Copy(ecrBytes,  md5hash_len * (bufIndex - 1), lastHash, m_Secret.Length, md5hash_len);
                else
                    System.Array.Copy(paddedPW, md5hash_len * (bufIndex - 1), lastHash, m_Secret.Length, md5hash_len);
						
                // Generate new hash element
                hashBytes = hash.ComputeHash(lastHash);

                // New basic conversion with parity
                for (int i2=0; i2 < md5hash_len; i2++) 
                {
                    ecrBytes[i2 + md5hash_len*bufIndex] = (byte)(paddedPW[i2 + md5hash_len*bufIndex] ^ hashBytes[i2]);
                }
            }
            return ecrBytes;
        } // public byte[] EncryptOrDecryptPassword


        public void AddPasswordAttribute (string password)
        {
            // The cut counts UTF-16 characters before UTF-8 encoding, so the encoded byte count
            // can exceed 128.
            if (password.Length>128)
            {
                // cut off
                password = password.Substring(0, 128);
            }

            byte[] pwdBytesRaw = StringToByteArray(password);
            int nRawLen = pwdBytesRaw.Length;
            int pwdLenPadded = nRawLen;

            // Pads with zero bytes to the next multiple of 16, at least 16: 5 bytes give 16, 16
            // stay 16, 17 give 32, and an empty password gives 16.
            if (nRawLen <= 0 || (((nRawLen % 16) != 0)))
            {
                pwdLenPadded = ((nRawLen + 16) / 16) * 16;
            }

            byte[] pwdBytesPadded = new byte[pwdLenPadded];
            
            pwdBytesRaw.CopyTo(pwdBytesPadded, 0);
            
            // This needs SetSecret and CreateRequestAuthenticator to have run first, because the
            // key stream reads both.
            byte[] ecryptedPwdBytes = EncryptOrDecryptPassword(pwdBytesPadded, true);
            AddAttribute (AttrType_UserPassword, ecryptedPwdBytes);
        }


        public bool DecryptPassword (byte[] encPassword, ref string Password)
        {
            int encPwdLen = encPassword.Length;
            // Only a nonzero multiple of 16 bytes is accepted, matching the padding in
            // AddPasswordAttribute; otherwise Password is left unchanged.
            bool bSuccess = ((encPwdLen > 0) && ((encPwdLen % 16) == 0));

            if (!bSuccess)
            {
                return bSuccess;
            }

            byte[] paddedPassword = EncryptOrDecryptPassword(encPassword, false);
            int i = 0;
            // The plain text ends at the first zero byte, which strips the padding; with no zero
            // byte the whole buffer is used.
            for (; i < paddedPassword.Length; i++)
            {
                if (paddedPassword[i] == 0) 
                {
                    break;
                }
            }
            Password = ByteArrayToString(paddedPassword, 0, i);
            return bSuccess;
        }

    } // public class RadiusPacket
} // namespace ValvoVex.Net.Radius
