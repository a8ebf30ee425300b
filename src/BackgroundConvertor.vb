' WPF value converters that take a ListViewItem as the binding value and read the DataRowView
' behind it. From that row's columns they derive a row background brush or a tooltip. Each Convert
' follows the same route: cast the value to the item container, look up its ListView index, then
' test columns in a fixed order where the first match returns. The background converters swallow
' any exception, such as a wrong value type or an unparsable date, and yield White. The tooltip
' converter returns the error text instead. All three work one way only, because ConvertBack
' throws.
Imports System.Windows.Data
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Controls

Public Class BackgroundConvertor
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            Dim V As System.Windows.Controls.ListViewItem = value



            ' If the item's owner is not a ListView, TryCast yields Nothing and this line throws,
            ' which the catch turns into White.
            Dim index As Integer = (TryCast(ItemsControl.ItemsControlFromItemContainer(V), System.Windows.Controls.ListView)).ItemContainerGenerator.IndexFromContainer(V)


            ' Rows not backed by a DataRowView fall through to White.
            If TypeOf (V.DataContext) Is System.Data.DataRowView Then

                Dim rv As System.Data.DataRowView = V.DataContext
                If rv("PENSDT").ToString.Trim <> String.Empty Then
                    ' The date is read from fixed positions: day from characters 1–2, month from
                    ' 4–5 and year from the last four. For example, "05.03.2021" becomes 5 March
                    ' 2021. A negative difference to Now means the date has passed. Malformed text
                    ' throws and ends as White.
                    If (New Date(Microsoft.VisualBasic.Right(rv("PENSDT"), 4), Mid(rv("PENSDT"), 4, 2), Microsoft.VisualBasic.Left(rv("PENSDT"), 2)) - Now).TotalSeconds < 0 Then
                        Return Brushes.LightSalmon


                    End If

                End If
                If rv("AUSDAT").ToString.Trim <> String.Empty Then
                    If (New Date(Microsoft.VisualBasic.Right(rv("AUSDAT"), 4), Mid(rv("AUSDAT"), 4, 2), Microsoft.VisualBasic.Left(rv("AUSDAT"), 2)) - Now).TotalSeconds < 0 Then
                        Return Brushes.LightSalmon


                    End If


                End If
                ' This is checked after the dates, so a passed date already returns first. A
                ' trimmed mismatch between the two org columns also marks the row.
                If rv("IPA_ORGBEZ").ToString.Trim <> rv("ORGBEZ").ToString.Trim Then

                    Return Brushes.LightSalmon



                End If
                ' Reached only when no salmon rule matched. For Perstype 10, any non-empty ABWBIS,
                ' AUSDAT or PENSDT gives the orange tint, whether the date is past or future.
                If rv("Perstype") = 10 Then
                    If (rv("ABWBIS") & rv("AUSDAT") & rv("PENSDT") & "").ToString.Trim <> String.Empty Then

                        ' Alpha 128 makes the orange half transparent.
                        Return New SolidColorBrush(Color.FromArgb(128, &HFF, &HA5, 0)) 'Orange
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
        Return Brushes.White

    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException("Operation not supported")
    End Function
End Class
''' <summary>
''' Colors a row LightGreen when SRC is True, else LightCoral when DEST is True, else White.
''' </summary>
Public Class BereichBackgroundConvertor
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            Dim V As System.Windows.Controls.ListViewItem = value



            Dim index As Integer = (TryCast(ItemsControl.ItemsControlFromItemContainer(V), System.Windows.Controls.ListView)).ItemContainerGenerator.IndexFromContainer(V)


            If TypeOf (V.DataContext) Is System.Data.DataRowView Then
                Dim rv As System.Data.DataRowView = V.DataContext

                ' DBNull becomes Nothing so the value fits Boolean?. A Nothing flag does not
                ' compare as True and is skipped.
                Dim bSrc As Boolean? = CType(IIf(IsDBNull(rv("SRC")), Nothing, rv("SRC")), Boolean?)
                Dim bDest As Boolean? = CType(IIf(IsDBNull(rv("DEST")), Nothing, rv("DEST")), Boolean?)
                ' SRC is tested first, so a row with both flags set shows green.
                If bSrc = True Then
                    Return Brushes.LightGreen
                End If
                If bDest = True Then
                    Return Brushes.LightCoral
                End If

            End If
        Catch ex As Exception
        End Try
        Return Brushes.White

    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException("Operation not supported")
    End Function
End Class
Public Class ToolTipConverter
    Implements IValueConverter

    Public Function Convert(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.Convert
        Try
            Dim V As System.Windows.Controls.ListViewItem = value



            Dim index As Integer = (TryCast(ItemsControl.ItemsControlFromItemContainer(V), System.Windows.Controls.ListView)).ItemContainerGenerator.IndexFromContainer(V)


            If TypeOf (V.DataContext) Is System.Data.DataRowView Then
                Dim D As System.Data.DataRowView = V.DataContext
                Dim sToolTip As String = ""

                If D("IPA_ORGBEZ").ToString.Trim <> D("ORGBEZ").ToString.Trim Then
                    sToolTip = "Die Abteilung der Person hat sich Verändert. Neue Abteilung: " & D("ORGBEZ").ToString.Trim
                End If


                ' For Perstype 10, every non-empty ABWBIS, AUSDAT and PENSDT is reported whatever
                ' its date. Other rows report AUSDAT and PENSDT only once the date has passed,
                ' mirroring the salmon rule in BackgroundConvertor.
                If D("perstype") = 10 Then

                    If D("ABWBIS").ToString.Trim <> String.Empty Then
                        ' vbCrLf is added only between messages, so the text never starts with an
                        ' empty line.
                        If sToolTip <> String.Empty Then sToolTip = sToolTip & vbCrLf
                        sToolTip = sToolTip & "Person ist derzeit nich anwesend! Abwesend bis: " & D("ABWBIS")
                    End If
                    If D("AUSDAT").ToString.Trim <> String.Empty Then
                        If sToolTip <> String.Empty Then sToolTip = sToolTip & vbCrLf
                        sToolTip = sToolTip & "Person ist oder wird in kürze austreten! Austrittsdatum: " & D("AUSDAT")
                    End If
                    If D("PENSDT").ToString.Trim <> String.Empty Then
                        If sToolTip <> String.Empty Then sToolTip = sToolTip & vbCrLf
                        sToolTip = sToolTip & "Person ist oder wird in kürze pensioniert! Pensionsdatum: " & D("PENSDT")
                    End If
                Else
                    If D("AUSDAT").ToString.Trim <> String.Empty Then

                        ' Uses the same fixed-position date parse as BackgroundConvertor; a
                        ' malformed date lands in the catch.
                        If (New Date(Microsoft.VisualBasic.Right(D("AUSDAT"), 4), Mid(D("AUSDAT"), 4, 2), Microsoft.VisualBasic.Left(D("AUSDAT"), 2)) - Now).TotalSeconds < 0 Then
                            If sToolTip <> String.Empty Then sToolTip = sToolTip & vbCrLf
                            sToolTip = sToolTip & "Person ist oder wird in kürze austreten! Austrittsdatum: " & D("AUSDAT")
                        End If
                    End If
                    If D("PENSDT").ToString.Trim <> String.Empty Then
                        If (New Date(Microsoft.VisualBasic.Right(D("PENSDT"), 4), Mid(D("PENSDT"), 4, 2), Microsoft.VisualBasic.Left(D("PENSDT"), 2)) - Now).TotalSeconds < 0 Then
                            If sToolTip <> String.Empty Then sToolTip = sToolTip & vbCrLf
                            sToolTip = sToolTip & "Person ist oder wird in kürze pensioniert! Pensionsdatum: " & D("PENSDT")
                        End If
                    End If
                End If
                ' When no message applies, the method falls through and returns Nothing.
                If sToolTip <> String.Empty Then
                    Return New ToolTip With {.Content = sToolTip}

                End If
            End If
        Catch ex As Exception
            ' Here, unlike the background converters, the exception message is shown to the user
            ' as text instead of being hidden.
            Return "Fehler beim Auswerten des Tooltips!" & vbCrLf & ex.Message
        End Try
        Return Nothing
    End Function


    Public Function ConvertBack(ByVal value As Object, ByVal targetType As Type, ByVal parameter As Object, ByVal culture As System.Globalization.CultureInfo) As Object Implements System.Windows.Data.IValueConverter.ConvertBack
        Throw New NotSupportedException("Operation not supported")
    End Function
End Class
