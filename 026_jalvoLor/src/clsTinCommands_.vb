' Finds, writes and reads Revit parameters of family instances, their types and their families.
' The lookup overloads search by name or by shared-parameter GUID, going from the instance to its
' type (FamilySymbol) and then to the Family, and return the first match or Nothing.
' funSetParameters matches a list of GUID/value pairs against the same levels and writes each
' match through funSetParameter, which converts the text to the parameter's storage.
' funParameterRead uses the GUID lookup and returns the value as text. Setting a parameter changes
' the model, so callers of the write functions need an open Revit transaction.
Imports Autodesk.Revit.DB
Imports System.Windows.Forms
Imports System.Runtime.InteropServices


Public Class clsTinCommands_

#Region "Parameter Funcs"

    ''' <summary>
    ''' One requested write. Only GUID is used to match a parameter in funSetParameters; Name is
    ''' carried along but never compared.
    ''' </summary>
    Public Structure SetParameters
        Public GUID As Guid
        Public Name As String
        Public Value As String
    End Structure


    ''' <summary>
    ''' Looks up a type parameter by name, then a family parameter of the same name. An exception in
    ''' either step is swallowed, so a failure on the type still lets the family be tried, and
    ''' Nothing means neither level had the name. When several parameters share the name, the first
    ''' one returned by GetParameters wins.
    ''' </summary>
    Public Shared Function funGetParameter(ByVal familySymb As FamilySymbol, ByVal Parametername As String) As Autodesk.Revit.DB.Parameter
        Try
            Dim ParamList As IList = familySymb.GetParameters(Parametername)

            If ParamList.Count > 0 Then
                Return familySymb.GetParameters(Parametername).First
            End If
        Catch ex As Exception

        End Try
        Try
            Dim ParamList As IList = familySymb.Family.GetParameters(Parametername)

            If ParamList.Count > 0 Then
                Return familySymb.Family.GetParameters(Parametername).First
            End If
        Catch ex As Exception

        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Scans the type's parameters, then the family's, and returns the first whose GUID equals the
    ''' given one. An exception while reading one parameter's GUID only skips that parameter; the
    ''' message box appears only if the enumeration itself fails.
    ''' </summary>
    Public Shared Function funGetParameter(ByVal familySymb As FamilySymbol, ByVal Guid As Guid) As Autodesk.Revit.DB.Parameter
        Try

            For Each v As Autodesk.Revit.DB.Parameter In familySymb.Parameters
                Try
                    If v.GUID = Guid Then Return v
                Catch ex As Exception

                End Try
            Next
            For Each v As Autodesk.Revit.DB.Parameter In familySymb.Family.Parameters
                Try
                    If v.GUID = Guid Then Return v
                Catch ex As Exception

                End Try
            Next
        Catch ex As Exception
            MessageBox.Show("clsJalvizo - searchParameter - FamilySymbol Guid" & vbCrLf & ex.StackTrace)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' Name lookup on three levels: instance, then its type, then its family. The first level with
    ''' any match decides, so an instance parameter hides a type parameter of the same name. If any
    ''' step throws, a message is shown and Nothing is returned.
    ''' </summary>
    Public Shared Function funGetParameter(ByVal FamilyInstance As FamilyInstance, ByVal Parametername As String) As Autodesk.Revit.DB.Parameter
        Try
            Dim pList As IList = FamilyInstance.GetParameters(Parametername)
            If pList.Count > 0 Then
                Return FamilyInstance.GetParameters(Parametername).First
            Else
                'Typ
                pList = FamilyInstance.Symbol.GetParameters(Parametername)
                If pList.Count > 0 Then
                    Return pList(0)
                Else
                    'Familienmerkmal
                    pList = FamilyInstance.Symbol.Family.GetParameters(Parametername)
                    If pList.Count > 0 Then
                        Return pList(0)
                    End If
                End If
            End If
        Catch ex As Exception
            MessageBox.Show("clsJalvizo - searchParameter - FamilyInstance Name" & vbCrLf & ex.StackTrace)
        End Try

        Return Nothing
    End Function
    ''' <summary>
    ''' GUID lookup over the same three levels as the name overload (instance, type, family),
    ''' returning the first hit.
    ''' </summary>
    Public Shared Function funGetParameter(ByVal FamilyInstance As FamilyInstance, ByVal Guid As Guid) As Autodesk.Revit.DB.Parameter
        Try

            For Each v As Autodesk.Revit.DB.Parameter In FamilyInstance.Parameters
                Try
                    If v.GUID = Guid Then Return v
                Catch ex As Exception

                End Try
            Next
            For Each v As Autodesk.Revit.DB.Parameter In FamilyInstance.Symbol.Parameters
                Try
                    If v.GUID = Guid Then Return v
                Catch ex As Exception

                End Try
            Next
            For Each v As Autodesk.Revit.DB.Parameter In FamilyInstance.Symbol.Family.Parameters
                Try
                    If v.GUID = Guid Then Return v
                Catch ex As Exception

                End Try
            Next

        Catch ex As Exception
            MessageBox.Show("clsJalvizo - searchParameter - FamilyInstance Guid" & vbCrLf & ex.StackTrace)
        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Converts the text val to the parameter's storage and sets it. True means the chosen branch
    ''' ran without an exception. On any exception, such as a bad number format, a message with the
    ''' value and the parameter's types is shown and False is returned.
    ''' </summary>
    Public Shared Function funSetParameter(ByVal RVTDoc As Document, ByVal parameter As Autodesk.Revit.DB.Parameter, val As String) As Boolean
        ' return:
        '  true - parameter has been successfully set
        '  false - something went wrong

        Dim check As Boolean
        Try

            Select Case parameter.Definition.ParameterType
                Case ParameterType.Number
                    parameter.Set(Double.Parse(val))
                    Return True
                Case ParameterType.Integer
                    parameter.Set(Int32.Parse(val))
                    Return True
                Case ParameterType.Length
                    ' Length values arrive in millimetres and are divided by 304.8 to give Revit's
                    ' internal feet, so "3048" becomes 10. Val is the same variable as val,
                    ' because VB names ignore case.
                    val = (Val / 304.8).ToString()
                    parameter.Set(Double.Parse(val))
                    Return True
                Case ParameterType.YesNo
                    Dim strVal As String = parameter.AsString()
                    ' check starts False, so only "1", "true" or "ja" store 1, with letter case
                    ' ignored for the words. Anything else, including "yes" or an empty string,
                    ' stores 0.
                    If val = "0" Then check = False
                    If val = "1" Then check = True
                    If val.ToString.ToUpper = "FALSE" Then check = False
                    If val.ToString.ToUpper = "TRUE" Then check = True
                    If val.ToString.ToUpper = "NEIN" Then check = False
                    If val.ToString.ToUpper = "JA" Then check = True

                    If check Then
                        parameter.Set(1)
                    Else
                        parameter.Set(0)
                    End If
                    Return True
                Case ParameterType.Text
                    parameter.Set(val.ToString & "")
                    Return True
                ' Other types: string-stored parameters take the text as is. Area and volume go
                ' through SetValueString, which reads the text in the document's display units and
                ' whose own result is returned. Everything else is parsed as Decimal and passed to
                ' Set.
                Case Else
                    If parameter.StorageType = StorageType.String Then
                        parameter.Set(val.ToString & "")
                        Return True
                    End If
                    If parameter.Definition.ParameterType = ParameterType.Area OrElse parameter.Definition.ParameterType = ParameterType.Volume Then
                        Return parameter.SetValueString(val)
                    End If
                    parameter.Set(Decimal.Parse(val.ToString))
                    Return True
            End Select
        Catch ex As Exception
            MessageBox.Show("Konnte Parameter nicht setzen: '" + parameter.Definition.Name + "' (type = " + parameter.Definition.ParameterType.ToString() + ", storage type = " + parameter.StorageType.ToString() + ") value = '" + val + "'" + vbLf + vbLf + ex.Message + vbLf + vbLf + ex.StackTrace)
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Writes the requested values onto matching parameters of the type, then of the family, and
    ''' returns the requests that found no parameter. The caller's list is changed: every matched
    ''' entry is removed, so a GUID set on the type is not set again on the family. If the same GUID
    ''' appears several times, all its entries are removed and the last value is written. A failed
    ''' write still counts as matched.
    ''' </summary>
    Public Shared Function funSetParameters(RVTDoc As Document, familySymb As FamilySymbol, val As List(Of SetParameters)) As List(Of SetParameters)

        For Each P As Autodesk.Revit.DB.Parameter In familySymb.Parameters
            Try
                Dim prms = val.Where(Function(v) v.GUID = P.GUID).ToList
                If prms.Count > 0 Then
                    Dim str As String = ""
                    For Each prm In prms
                        ' Removing from val inside this loop works because prms is a separate copy
                        ' made by ToList.
                        str = prm.Value : val.Remove(prm)
                    Next
                    funSetParameter(RVTDoc, P, str)
                    ' Stops as soon as every request has been used; the new empty list then stands
                    ' for nothing left.
                    If val.Count = 0 Then Return New List(Of SetParameters)
                End If
            Catch ex As Exception

            End Try

        Next
        For Each p As Autodesk.Revit.DB.Parameter In familySymb.Family.Parameters
            Try
                Dim prms = val.Where(Function(v) v.GUID = p.GUID).ToList
                If prms.Count > 0 Then
                    Dim str As String = ""
                    For Each prm In prms
                        str = prm.Value : val.Remove(prm)
                    Next
                    funSetParameter(RVTDoc, p, str)
                    If val.Count = 0 Then Return New List(Of SetParameters)
                End If
            Catch ex As Exception

            End Try

        Next

        Return val
    End Function
    ''' <summary>
    ''' Same as the type overload, but over three levels: instance, type, family. Example: with
    ''' requests A="1", A="2" and B="x", an instance that has A and a type that has B, A is set to
    ''' "2", B to "x", and an empty list is returned. If B existed nowhere, a list holding only B
    ''' would come back.
    ''' </summary>
    Public Shared Function funSetParameters(RVTDoc As Document, FamilyInstance As FamilyInstance, val As List(Of SetParameters)) As List(Of SetParameters)

        For Each P As Autodesk.Revit.DB.Parameter In FamilyInstance.Parameters
            Try
                Dim prms = val.Where(Function(v) v.GUID = P.GUID).ToList
                If prms.Count > 0 Then
                    Dim str As String = ""
                    For Each prm In prms
                        str = prm.Value : val.Remove(prm)
                    Next
                    funSetParameter(RVTDoc, P, str)
                    If val.Count = 0 Then Return New List(Of SetParameters)
                End If
            Catch ex As Exception

            End Try

        Next
        For Each p As Autodesk.Revit.DB.Parameter In FamilyInstance.Symbol.Parameters
            Try
                Dim prms = val.Where(Function(v) v.GUID = p.GUID).ToList
                If prms.Count > 0 Then
                    Dim str As String = ""
                    For Each prm In prms
                        str = prm.Value : val.Remove(prm)
                    Next
                    funSetParameter(RVTDoc, p, str)
                    If val.Count = 0 Then Return New List(Of SetParameters)
                End If
            Catch ex As Exception

            End Try

        Next
        For Each p As Autodesk.Revit.DB.Parameter In FamilyInstance.Symbol.Family.Parameters
            Try
                Dim prms = val.Where(Function(v) v.GUID = p.GUID).ToList
                If prms.Count > 0 Then
                    Dim str As String = ""
                    For Each prm In prms
                        str = prm.Value : val.Remove(prm)
                    Next
                    funSetParameter(RVTDoc, p, str)
                    If val.Count = 0 Then Return New List(Of SetParameters)
                End If
            Catch ex As Exception

            End Try

        Next

        Return val
    End Function


    ''' <summary>
    ''' Returns the value of the type or family parameter with this GUID as text, or an empty string
    ''' when it is missing or cannot be read. Double and integer values come from AsValueString, so
    ''' they are formatted in the document's display units (a length does not show in feet); strings
    ''' come from AsString.
    ''' </summary>
    Public Shared Function funParameterRead(ByVal familySymb As FamilySymbol, ByVal Guid As Guid) As String
        Dim p As Autodesk.Revit.DB.Parameter = Nothing
        Dim value As String = ""

        Try
            p = funGetParameter(familySymb, Guid)
            If Not p Is Nothing Then
                Try
                    Select Case p.StorageType
                        Case StorageType.Double
                            value = p.AsValueString
                        Case StorageType.String
                            value = p.AsString
                        Case StorageType.Integer
                            value = p.AsValueString
                        ' Other storage, such as an element id, goes through AsString, which may
                        ' give Nothing; the check below turns that into an empty string.
                        Case Else
                            value = p.AsString
                    End Select
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception

        End Try
        If value Is Nothing Then value = ""

        Return value
    End Function
    ''' <summary>
    ''' Same as the type overload, but searches instance, type and family in that order.
    ''' </summary>
    Public Shared Function funParameterRead(ByVal FamilyInst As FamilyInstance, ByVal Guid As Guid) As String
        Dim p As Autodesk.Revit.DB.Parameter = Nothing
        Dim value As String = ""

        Try
            p = funGetParameter(FamilyInst, Guid)
            If Not p Is Nothing Then
                Try
                    Select Case p.StorageType
                        Case StorageType.Double
                            value = p.AsValueString
                        Case StorageType.String
                            value = p.AsString
                        Case StorageType.Integer
                            value = p.AsValueString
                        Case Else
                            value = p.AsString
                    End Select
                Catch ex As Exception

                End Try

            End If
        Catch ex As Exception

        End Try
        If value Is Nothing Then value = ""
        Return value
    End Function

#End Region

End Class
