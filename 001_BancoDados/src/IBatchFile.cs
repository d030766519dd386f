using System.Collections.Generic;

namespace BancoDados
{
    /// <summary>
    /// One packaged script file: its number in the package, its size in bytes and its SQL batches.
    /// </summary>
    public interface IBatchFile<T>
    {
        int fileNumber { get; }
        long size { get; }
        IList<T> batch { get; }
    }
}
