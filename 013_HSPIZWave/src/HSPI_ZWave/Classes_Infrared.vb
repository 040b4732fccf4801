' Record classes for the infrared database, one per table-like entity (company, manufacturer,
' region, product, device and code list), each holding an integer ID and trimmed string fields.
' Every string property stores Nothing as an empty string and trims anything else, so readers
' never get Nothing or padded text. IR_Codes refers to the other records only by integer IDs and
' keeps its codes as one comma-separated string, which CodesArray turns into a UInt16 array and
' back. IR_Data holds object references to one instance of each record so they can be passed
' around together.
Namespace HSPI_ZWave
Module Classes_Infrared

#Region "Infrared Database Classes"

    ''' <summary>
    ''' Company_ID here is a String, unlike the Integer Company_ID on IR_ZWProduct, so the two
    ''' cannot be compared directly.
    ''' </summary>
    Friend Class IR_ZWCompany

        Public ID As Integer

        Private mvarCompany_ID As String = ""
        Public Property Company_ID() As String
            Get
                ' The field starts as "" and the setter never stores Nothing, so this check only
                ' ensures the getter can never return Nothing; every string property below uses
                ' the same pattern.
                If mvarCompany_ID Is Nothing Then mvarCompany_ID = ""
                Return mvarCompany_ID
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarCompany_ID = ""
                    Exit Property
                End If
                ' Trim removes leading and trailing whitespace, so " Acme " is stored and returned
                ' as "Acme".
                mvarCompany_ID = Value.Trim
            End Set
        End Property

        Private mvarCompany_Name As String = ""
        Public Property Company_Name() As String
            Get
                If mvarCompany_Name Is Nothing Then mvarCompany_Name = ""
                Return mvarCompany_Name
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarCompany_Name = ""
                    Exit Property
                End If
                mvarCompany_Name = Value.Trim
            End Set
        End Property


    End Class

    Friend Class IR_Manufacturer

        Public ID As Integer

        Private mvarMFG_Name As String = ""
        Public Property MFG_Name() As String
            Get
                If mvarMFG_Name Is Nothing Then mvarMFG_Name = ""
                Return mvarMFG_Name
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarMFG_Name = ""
                    Exit Property
                End If
                mvarMFG_Name = Value.Trim
            End Set
        End Property

    End Class

    Friend Class IR_Region

        Public ID As Integer

        Private mvarRegion_Name As String = ""
        Public Property Region_Name() As String
            Get
                If mvarRegion_Name Is Nothing Then mvarRegion_Name = ""
                Return mvarRegion_Name
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarRegion_Name = ""
                    Exit Property
                End If
                mvarRegion_Name = Value.Trim
            End Set
        End Property

    End Class

    Friend Class IR_ZWProduct

        Public ID As Integer
        Public Company_ID As Integer

        Private mvarCompany_Prod_ID As String = ""
        Public Property Company_Prod_ID() As String
            Get
                If mvarCompany_Prod_ID Is Nothing Then mvarCompany_Prod_ID = ""
                Return mvarCompany_Prod_ID
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarCompany_Prod_ID = ""
                    Exit Property
                End If
                mvarCompany_Prod_ID = Value.Trim
            End Set
        End Property


        Private mvarCompany_Prod_Type As String = ""
        Public Property Company_Prod_Type() As String
            Get
                If mvarCompany_Prod_Type Is Nothing Then mvarCompany_Prod_Type = ""
                Return mvarCompany_Prod_Type
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarCompany_Prod_Type = ""
                    Exit Property
                End If
                mvarCompany_Prod_Type = Value.Trim
            End Set
        End Property

    End Class

    Friend Class IR_Device

        Public ID As Integer

        Private mvarDevice_Name As String = ""
        Public Property Device_Name() As String
            Get
                If mvarDevice_Name Is Nothing Then mvarDevice_Name = ""
                Return mvarDevice_Name
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarDevice_Name = ""
                    Exit Property
                End If
                mvarDevice_Name = Value.Trim
            End Set
        End Property

    End Class

    ''' <summary>
    ''' Links to the other records are plain integer fields, not object references; nothing here
    ''' checks that the IDs exist.
    ''' </summary>
    Friend Class IR_Codes

        Public ID As Integer
        Public ZWCompany_ID As Integer
        Public Manufacturer_ID As Integer
        Public Region_ID As Integer
        Public ZWProduct_ID As Integer
        Public Device_ID As Integer

        Private mvarCodes As String = ""
        Public Property Codes() As String
            Get
                If mvarCodes Is Nothing Then mvarCodes = ""
                Return mvarCodes
            End Get
            Set(ByVal Value As String)
                If Value Is Nothing Then
                    mvarCodes = ""
                    Exit Property
                End If
                ' Only the outer ends are trimmed, so " 1, 2 " is stored as "1, 2"; CodesArray
                ' still reads it because UInt16.TryParse accepts surrounding whitespace by
                ' default.
                mvarCodes = Value.Trim
            End Set
        End Property

        ''' <summary>
        ''' Nothing is cached: each read parses the current Codes text into a new array, and each
        ''' write rebuilds that text.
        ''' </summary>
        Public Property CodesArray As System.UInt16()
            Get
                Dim col As New List(Of UInt16)

                If mvarCodes Is Nothing Then Return col.ToArray
                If String.IsNullOrEmpty(mvarCodes.Trim) = True Then Return col.ToArray

                Dim arr As String() = Nothing
                ' The CType gives a one-element Char array, so the text is split on commas only.
                arr = mvarCodes.Split(CType(",", Char()))
                If arr Is Nothing Then Return col.ToArray
                If arr.Length = 0 Then Return col.ToArray

                Dim X As UInt16
                For Each code As String In arr
                    If code Is Nothing Then Continue For
                    ' Empty entries are skipped, so "1,,2" and "1,2," both give {1, 2}.
                    If String.IsNullOrEmpty(code.Trim) = True Then Continue For
                    Try
                        ' Entries that fail TryParse, such as text, negative numbers or values
                        ' above 65535, are dropped without error: "10,abc,70000,20" gives {10,
                        ' 20}.
                        If UInt16.TryParse(code, X) Then
                            col.Add(X)
                        End If
                    Catch ex As Exception

                    End Try
                Next

                Return col.ToArray

            End Get
            Set(value As System.UInt16())

                ' Nothing and an empty array both clear the stored text to "".
                If value Is Nothing Then
                    mvarCodes = ""
                    Exit Property
                End If

                If value.Length < 1 Then
                    mvarCodes = ""
                    Exit Property
                End If

                Dim X As String = ""
                For Each code As System.UInt16 In value
                    ' UInt16.ToString is never empty, so X is empty only before the first value,
                    ' which therefore gets no leading comma: {10, 20, 30} becomes "10,20,30", and
                    ' reading it back returns the same array.
                    If String.IsNullOrEmpty(X) Then
                        X &= code.ToString
                    Else
                        X &= "," & code.ToString
                    End If
                Next

                mvarCodes = X

            End Set
        End Property

    End Class

    ''' <summary>
    ''' All six references start as Nothing and the parameterless constructor leaves them so;
    ''' callers must check each one before use.
    ''' </summary>
    Friend Class IR_Data

        Public ID As Integer
        Public ZWCompany As IR_ZWCompany = Nothing
        Public Manufacturer As IR_Manufacturer = Nothing
        Public Region As IR_Region = Nothing
        Public ZWProduct As IR_ZWProduct = Nothing
        Public IRDevice As IR_Device = Nothing
        Public IRCodes As IR_Codes = Nothing

        Public Sub New()

        End Sub

    End Class

#End Region

End Module
End Namespace
