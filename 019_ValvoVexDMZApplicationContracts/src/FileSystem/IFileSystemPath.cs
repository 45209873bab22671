/*
 * Exposes a path as a read-only collection of its string segments.
 */
using System;
using System.Collections.Generic;

namespace ValvoVex.DMZ.Application.Contracts.FileSystem
{
    public interface IFileSystemPath
    {
        IReadOnlyCollection<String> Parts { get; }
    }
}
