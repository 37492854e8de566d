Imports System.Text.RegularExpressions
Imports Teigha.DatabaseServices

''' <summary>
''' Drawing helpers shared by the CBox functions.
''' </summary>
Public Class CBoxToolsCAD

    Public Class CBoxConstants
        ''' <summary>Name of the function group "BIM, various", by LanguageCodeAsInt: German, English.</summary>
        Public Shared ReadOnly CBoxGroupName_BIMDIV As String() = {"BIM-Diverses", "BIM-Miscellaneous"}
        ''' <summary>Characters that a layer or other symbol name may not hold.</summary>
        Public Shared ReadOnly DisallowedCharForNAMES As Char() = "<>/\"":;?*|,=`".ToCharArray
    End Class

    ''' <summary>
    ''' Returns the id of the layer LayerName, making it when missing (and current when SetCurrent).
    ''' A blank name gives ObjectId.Null, which is not valid.
    ''' </summary>
    Public Shared Function createLayer(ByRef TrAct As Transaction, ByRef AcadDB As Database, ByVal LayerName As String, Optional ByVal SetCurrent As Boolean = False) As ObjectId
        Dim tLayerID As ObjectId = ObjectId.Null
        If String.IsNullOrWhiteSpace(LayerName) Then
            Return tLayerID
        End If
        Try
            Dim tLayTbl As LayerTable = TrAct.GetObject(AcadDB.LayerTableId, OpenMode.ForRead)
            If tLayTbl.Has(LayerName) Then
                tLayerID = tLayTbl(LayerName)
            Else
                tLayTbl = TrAct.GetObject(AcadDB.LayerTableId, OpenMode.ForWrite)
                Dim tLayTRec As New LayerTableRecord With {.Name = LayerName}
                tLayerID = tLayTbl.Add(tLayTRec)
                TrAct.AddNewlyCreatedDBObject(tLayTRec, True)
            End If
            If SetCurrent Then
                AcadDB.Clayer = tLayerID
            End If
        Catch ex As Exception
            If CBoxBase.LanguageCodeShort.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Layer konnte nicht erstellt werden: '" & LayerName & "'.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Layer could not be created: '" & LayerName & "'.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Err)
            End If
        End Try
        Return tLayerID
    End Function

    ''' <summary>
    ''' Whether Value matches an entry of ValueList; entries may hold the wildcards * and ?, and an
    ''' empty entry matches only an empty value.
    ''' </summary>
    Public Shared Function isStringPartOfList(ByVal Value As String, ByVal ValueList As Array, ByVal CaseSensitive As Boolean) As Boolean
        Dim tOptions As RegexOptions = If(CaseSensitive, RegexOptions.None, RegexOptions.IgnoreCase)
        For Each tEntry As Object In ValueList
            Dim tPattern As String = "^" & Regex.Escape(CStr(tEntry).Trim).Replace("\*", ".*").Replace("\?", ".") & "$"
            If Regex.IsMatch(If(Value, ""), tPattern, tOptions) Then
                Return True
            End If
        Next
        Return False
    End Function

End Class
