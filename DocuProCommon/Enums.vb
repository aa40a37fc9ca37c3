Namespace Enums

    Public Enum ExcludeFromCodeCoverageReasons
        GetterOrSetter
        ThinLayer
        Initialization
        PassThrough
    End Enum

    ''' <summary>
    ''' The formats in which ImageProcessor.WriteAnnotationDataToFile writes annotation data.
    ''' </summary>
    Public Enum AnnotationExtractOutputFormats
        Xml
        Csv
    End Enum

    Public Enum VINTelligenceReturnCodes
        NotChecked
        Valid
        Invalid
    End Enum

End Namespace
