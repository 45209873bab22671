using System;
using System.ComponentModel;

namespace ValvoVex.DMZ.Reports
{
	/// <summary>
	/// Reads the Description attribute of an enum member, for the display names of report types,
	/// categories and the other report enums.
	/// </summary>
	public static class EnumDescConverter
	{
		public static string GetEnumDescription(Enum value)
		{
			return GetEnumDescription(value.GetType(), value.ToString());
		}

		/// <summary>
		/// The description of the member named memberName; a member without a Description, or a
		/// name that is no member, gives the name itself.
		/// </summary>
		public static string GetEnumDescription(Type enumType, string memberName)
		{
			var field = enumType.GetField(memberName);
			var description = field == null ? null : (DescriptionAttribute)Attribute.GetCustomAttribute(field, typeof(DescriptionAttribute));
			return description != null ? description.Description : memberName;
		}
	}
}
