Imports System.Collections.Generic

Namespace SizingCorrelation

    ''' <summary>
    ''' Relief-valve sizing data.
    ''' </summary>
    Public NotInheritable Class Correlation

        ''' <summary>
        ''' Square metres per square inch.
        ''' </summary>
        Private Const SquareInch As Double = 0.00064516

        ''' <summary>
        ''' Effective areas, in square inches, of the standard (API 526) relief-valve orifice letters.
        ''' </summary>
        Private Shared ReadOnly m_AreasInSquareInches As New Dictionary(Of String, Double) From {
            {"D", 0.11}, {"E", 0.196}, {"F", 0.307}, {"G", 0.503}, {"H", 0.785}, {"J", 1.287}, {"K", 1.838},
            {"L", 2.853}, {"M", 3.6}, {"N", 4.34}, {"P", 6.38}, {"Q", 11.05}, {"R", 16.0}, {"T", 26.0}}

        ''' <summary>
        ''' Gets the effective orifice area of a letter code, in m².
        ''' </summary>
        ''' <param name="code">Orifice letter, e.g. "J"; blanks around it and lower case are accepted.</param>
        ''' <returns>The area in m², or 0 for a code that is not a standard letter (Sources converts and
        ''' stores the result as it is, and 0 stays 0 in every unit set).</returns>
        Public Shared Function OrificeAreaFromCode(ByVal code As String) As Double
            Dim area As Double
            If code IsNot Nothing AndAlso m_AreasInSquareInches.TryGetValue(code.Trim().ToUpperInvariant(), area) Then
                Return area * SquareInch
            End If
            Return 0
        End Function

    End Class

End Namespace
