// Stand-in for the FDT interop assembly's IPersistStreamInit declaration (namespace Jigfdt.COMInterop), through which
// a frame application saves and loads a driver instance. Only the members the runtime (008) implements.
using System.Runtime.InteropServices;

namespace Jigfdt.COMInterop
{
    public interface UCOMIPersistStreamInit
    {
        int IsDirty();
        void GetSizeMax(ref long pcbSize);
        void InitNew();
        void Load(UCOMIStream pStm);
        void Save(UCOMIStream pStm, bool fClearDirty);
    }
}
