/*
 * Factory that hands out IFileSystem instances through a parameterless Create.
 */
namespace ValvoVex.DMZ.Application.Contracts.FileSystem
{
    public interface IFileSystemFactory
    {
        IFileSystem Create();
    }
}
