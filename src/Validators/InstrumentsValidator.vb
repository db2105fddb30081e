''' <summary>
''' Collects one instrument (document type) and builds its Instruments row. No log template is
''' given, so entries are copies of one that names the Instruments section.
''' </summary>
Public Class InstrumentsValidator

    Private ReadOnly logTemplate As New ConversionLog With {.DocNumber = String.Empty, .ConversionSection = ConversionSections.Instruments.ToString()}
    Private instrumentName As String
    Private code As String
    Private description As String

    Public Sub setInstrumentName(ByVal value As String, ByVal logs As List(Of ConversionLog))
        instrumentName = CutToColumn(value, TEXT_LENGTH, "InstrumentName", True, logs, logTemplate)
    End Sub

    ''' <summary>The code, and the description that goes with it.</summary>
    Public Sub setCode(ByVal value As String, ByVal descriptionValue As String, ByVal logs As List(Of ConversionLog))
        code = CutToColumn(value, TEXT_LENGTH, "Code", True, logs, logTemplate)
        description = CutToColumn(descriptionValue, TEXT_LENGTH, "Description", True, logs, logTemplate)
    End Sub

    ''' <summary>Returns a new Instrument holding the values set.</summary>
    Public Function Validate() As ConversionStorage.Domain.Instrument
        Return New ConversionStorage.Domain.Instrument With {.InstrumentName = instrumentName, .Code = code, .Description = description}
    End Function

End Class
