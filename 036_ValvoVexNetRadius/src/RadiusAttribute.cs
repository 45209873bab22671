/*
 * Holds one RADIUS attribute as a type byte and raw value bytes. The vendor-specific fields are
 * filled only when a vendor-specific attribute is built or parsed. The constructors encode strings
 * through RadiusPacket's UTF-8 helper and integers as four big-endian bytes, and they wrap vendor
 * values in a vendor header inside the value.
 */
using System;

namespace ValvoVex.Net.Radius
{
	public struct RadiusAttribute
	{
		public byte     AttrType;
		public int		AttrVendorID;    
		public byte[]   AttrValue;
		public byte     AttrVendorType;
		public byte[]   AttrVendorValue; 

		public RadiusAttribute(byte Type, byte[] aryValue)
		{
			AttrType        = Type;
			AttrVendorID    = 0;    
			AttrValue       = aryValue;
			AttrVendorType  = 0;
			AttrVendorValue = null;
		} // RadiusAttribute


		public RadiusAttribute(byte Type, string strValue)
		{
			AttrType        = Type;
			AttrVendorID    = 0;    
			AttrValue       = RadiusPacket.StringToByteArray(strValue);
			AttrVendorType  = 0;
			AttrVendorValue = null;
		} // RadiusAttribute


		/// <summary>
		/// Value layout: byte 0 is zero, bytes 1-3 are the low 24 bits of VendorID, then vendor
		/// type, then vendor length (2 plus value length), then the value. A 4-byte value gives a
		/// 10-byte AttrValue with vendor length 6.
		/// </summary>
		public RadiusAttribute(int VendorID, byte VendorType, string strValue)
		{
			AttrType        = RadiusPacket.AttrType_VendorSpecific;
			AttrVendorID    = VendorID;
			AttrVendorType  = VendorType;
			AttrVendorValue = RadiusPacket.StringToByteArray(strValue);
			AttrValue       = new byte[AttrVendorValue.Length + 6];
			AttrValue[0]    = 0;
			AttrValue[1]    = (byte)((VendorID >> 16) & 0xff);;
			AttrValue[2]    = (byte)((VendorID >> 8) & 0xff);;
			AttrValue[3]    = (byte)(VendorID & 0xff);
			AttrValue[4]    = VendorType;
			AttrValue[5]    = (byte)(2 + AttrVendorValue.Length);
			AttrVendorValue.CopyTo(AttrValue, 6);
		} // RadiusAttribute


		/// <summary>
		/// Big-endian order: 300 becomes 00 00 01 2C.
		/// </summary>
		public RadiusAttribute(byte Type, int intValue)
		{
			AttrType        = Type;
			byte [] tmp     = new byte[4];
			tmp [0]         = (byte)((intValue >> 24) & 0xff);
			tmp [1]         = (byte)((intValue >> 16) & 0xff);
			tmp [2]         = (byte)((intValue >> 8)  & 0xff);
			tmp [3]         = (byte)((intValue >> 0)  & 0xff);
			AttrValue       = tmp;
			AttrVendorID    = 0;    
			AttrVendorType  = 0;
			AttrVendorValue = null;
		} // RadiusAttribute
	} // public struct RadiusAttribute
} // namespace ValvoVex.Net.Radius
