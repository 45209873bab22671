/*
 * Reads, writes and deletes Windows registry values, either by name alone or under a named subkey,
 * and lists subkeys. The generic getters take a defaultValue that itself defaults to default(T).
 * The setters take a RegistryValueKind that sets the stored registry type. Deletion works on a
 * single value or on a whole subkey.
 */
using System.Collections.Generic;
using Microsoft.Win32;

namespace ValvoVex.DMZ.Application.Contracts.Infrastructure
{
    public interface IRegistryService
    {
        IEnumerable<string> ListValvovexRegistrySubkeys(string subkey);

        T GetValvovexRegistryValue<T>(string name, T defaultValue = default(T));

        T GetValvovexRegistrySubkeyValue<T>(string subkey, string name, T defaultValue = default(T));

        void SetValvovexRegistryValue(string name, object value, RegistryValueKind kind);

        void SetValvovexRegistrySubkeyValue(string subkey, string name, object value, RegistryValueKind kind);

        void DeleteValvovexRegistryValue(string name);

        void DeleteValvovexRegistrySubkeyValue(string subkey, string name);

        void DeleteValvovexRegistrySubkey(string subkey);
    }
}
