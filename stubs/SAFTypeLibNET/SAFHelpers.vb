' Stand-in for the host program's type library, which can't be had here: the parameter
' collection and the helper functions that the TSD export plug-in calls.

Namespace Mellaria.SAF.SAFParamsTypeLib
    ''' <summary>A collection of named values.</summary>
    Public Interface ISAFParams
        Default Property Item(Name As String) As Object
    End Interface

    Public Class SAFParams
        Implements ISAFParams

        Private ReadOnly mValues As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Default Public Property Item(Name As String) As Object Implements ISAFParams.Item
            Get
                Dim Value As Object = Nothing
                mValues.TryGetValue(Name, Value)
                Return Value
            End Get
            Set(Value As Object)
                mValues(Name) = Value
            End Set
        End Property
    End Class
End Namespace

Namespace Mellaria.SAF.ServFunctions
    Public Class SAFServFunctions
        ''' <summary>The value named Name in Params; Nothing for a name never set.</summary>
        Public Shared Property ParamsValue(Params As SAFParamsTypeLib.ISAFParams, Name As String) As Object
            Get
                Return Params(Name)
            End Get
            Set(Value As Object)
                Params(Name) = Value
            End Set
        End Property
    End Class
End Namespace

Namespace Mellaria.SAF.VB6Helper
    Public Class VB6Helper
        Public Shared Function CreateParams() As SAFParamsTypeLib.ISAFParams
            Return New SAFParamsTypeLib.SAFParams()
        End Function

        ''' <summary>VB6's Format. For the format "." VB6 gives the current culture's decimal separator.</summary>
        Public Shared Function Vb6Format(Value As Object, Format As String) As String
            If Format = "." Then Return Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator
            Return Strings.Format(Value, Format)
        End Function
    End Class
End Namespace
