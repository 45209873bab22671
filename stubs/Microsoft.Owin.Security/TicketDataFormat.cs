using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Claims;
using Microsoft.Owin.Security.DataHandler.Serializer;
using Microsoft.Owin.Security.DataProtection;

namespace Microsoft.Owin.Security.DataHandler
{
    /// <summary>
    /// Authentication tickets as protected text (the form of access and refresh tokens).
    /// </summary>
    public class TicketDataFormat : SecureDataFormat<AuthenticationTicket>
    {
        public TicketDataFormat(IDataProtector protector)
            : base(DataSerializers.Ticket, protector)
        {
        }
    }
}

namespace Microsoft.Owin.Security.DataHandler.Serializer
{
    public interface IDataSerializer<TModel>
    {
        byte[] Serialize(TModel model);

        TModel Deserialize(byte[] data);
    }

    public static class DataSerializers
    {
        public static IDataSerializer<AuthenticationTicket> Ticket { get; } = new TicketSerializer();
    }

    /// <summary>
    /// Writes a ticket as deflated binary: a format version, the identity (authentication type,
    /// name and role claim types, claims with type, value, value type and issuers) and the
    /// properties dictionary.
    /// </summary>
    public class TicketSerializer : IDataSerializer<AuthenticationTicket>
    {
        private const int FormatVersion = 3;
        private const string DefaultMarker = "\0";

        public byte[] Serialize(AuthenticationTicket model)
        {
            using (var memory = new MemoryStream())
            {
                using (var compression = new DeflateStream(memory, CompressionLevel.Optimal))
                using (var writer = new BinaryWriter(compression))
                {
                    Write(writer, model);
                }
                return memory.ToArray();
            }
        }

        public AuthenticationTicket Deserialize(byte[] data)
        {
            using (var memory = new MemoryStream(data))
            using (var compression = new DeflateStream(memory, CompressionMode.Decompress))
            using (var reader = new BinaryReader(compression))
            {
                return Read(reader);
            }
        }

        private static void Write(BinaryWriter writer, AuthenticationTicket ticket)
        {
            writer.Write(FormatVersion);
            ClaimsIdentity identity = ticket.Identity;
            writer.Write(identity.AuthenticationType ?? string.Empty);
            WriteWithDefault(writer, identity.NameClaimType, ClaimsIdentity.DefaultNameClaimType);
            WriteWithDefault(writer, identity.RoleClaimType, ClaimsIdentity.DefaultRoleClaimType);
            var claims = identity.Claims.ToList();
            writer.Write(claims.Count);
            foreach (Claim claim in claims)
            {
                WriteWithDefault(writer, claim.Type, identity.NameClaimType);
                writer.Write(claim.Value);
                WriteWithDefault(writer, claim.ValueType, ClaimValueTypes.String);
                WriteWithDefault(writer, claim.Issuer, ClaimsIdentity.DefaultIssuer);
                WriteWithDefault(writer, claim.OriginalIssuer, claim.Issuer);
            }

            IDictionary<string, string> properties = ticket.Properties.Dictionary;
            writer.Write(properties.Count);
            foreach (var property in properties)
            {
                writer.Write(property.Key);
                writer.Write(property.Value ?? string.Empty);
            }
        }

        private static AuthenticationTicket Read(BinaryReader reader)
        {
            if (reader.ReadInt32() != FormatVersion)
            {
                return null;
            }

            string authenticationType = reader.ReadString();
            string nameClaimType = ReadWithDefault(reader, ClaimsIdentity.DefaultNameClaimType);
            string roleClaimType = ReadWithDefault(reader, ClaimsIdentity.DefaultRoleClaimType);
            int count = reader.ReadInt32();
            var claims = new List<Claim>(count);
            for (int i = 0; i < count; i++)
            {
                string type = ReadWithDefault(reader, nameClaimType);
                string value = reader.ReadString();
                string valueType = ReadWithDefault(reader, ClaimValueTypes.String);
                string issuer = ReadWithDefault(reader, ClaimsIdentity.DefaultIssuer);
                string originalIssuer = ReadWithDefault(reader, issuer);
                claims.Add(new Claim(type, value, valueType, issuer, originalIssuer));
            }
            var identity = new ClaimsIdentity(claims, authenticationType.Length == 0 ? null : authenticationType, nameClaimType, roleClaimType);

            int propertyCount = reader.ReadInt32();
            var properties = new Dictionary<string, string>(propertyCount, StringComparer.Ordinal);
            for (int i = 0; i < propertyCount; i++)
            {
                string key = reader.ReadString();
                properties[key] = reader.ReadString();
            }
            return new AuthenticationTicket(identity, new AuthenticationProperties(properties));
        }

        private static void WriteWithDefault(BinaryWriter writer, string value, string defaultValue)
        {
            writer.Write(string.Equals(value, defaultValue, StringComparison.Ordinal) ? DefaultMarker : value);
        }

        private static string ReadWithDefault(BinaryReader reader, string defaultValue)
        {
            string value = reader.ReadString();
            return string.Equals(value, DefaultMarker, StringComparison.Ordinal) ? defaultValue : value;
        }
    }
}
