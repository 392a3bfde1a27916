// Stands in for the ATL types of the Windows host (atlbase.h/atlcom.h) that 006_part/src/Module_VC11.cs names, under the
// short names the compiled module gives them (h, l, n, av, aw). Opaque: Module only passes pointers to them on or reads
// them at fixed x86 offsets.
namespace ATL
{
    internal struct h { }
    internal struct l { }
    internal struct n { }
    internal struct av { }
    internal struct aw { }
    internal struct CAtlMfcModule { }
    internal struct CComCriticalSection { }
    internal struct CComBSTR { }
    internal struct CComTypeInfoHolder
    {
        internal struct stringdispid { }
    }
}
