' Stand-in for Crystal Reports' CrystalDecisions.Shared.ExportFormatType; only the PDF format is used.
Namespace CrystalDecisions.Shared

    Public Enum ExportFormatType
        PortableDocFormat = 5
    End Enum

End Namespace
