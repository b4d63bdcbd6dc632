' Builds the XML element tree for one runtime filter parameter of an ad hoc report: a Division
' that holds a caption label, one or two input elements, their validations and an optional
' closing-parenthesis label. ToXML chooses the input kind from myIsDropDown, myControlType, the
' operator and the data category. For select lists it attaches a DataLayer, filled by
' DefineDataLayer, plus calculated columns that reformat date and bit values for display. Every
' element is created through xmlRpt, so the returned tree belongs to that document. In table mode
' the caller passes a row number and a running column counter by reference, and ToXML advances the
' counter once for each Column it creates.
Imports System.Web.HttpContext
Imports System.Xml
Imports rdServer
Imports System.Globalization

Partial Public Class NewReportBuilder

#Region "RuntimeParameter"

    Partial Private Class RuntimeParameter
        ''' <summary>
        ''' Returns a detached Division whose ID is "div" plus sID; the caller must append it. When
        ''' bUseTable is true, every Column created here gets the ID "c" &amp; iRow &amp; "_" &amp;
        ''' iCol, and iCol is incremented after each one, so the caller's next parameter continues
        ''' the numbering. For example, with iRow=2, iCol=0, an extra column and a BETWEEN operator,
        ''' the columns are c2_0, c2_1 and c2_2, and iCol comes back as 3. Without the extra column
        ''' only c2_0 is made and iCol comes back as 1.
        ''' </summary>
        Friend Function ToXML(ByVal bUseTable As Boolean, ByVal bExtraColumn As Boolean, ByVal iRow As Integer, ByRef iCol As Integer) As System.Xml.XmlElement
            ' The elements are created from xmlRpt but not inserted into it here, so the returned
            ' tree should be appended into that same document by the caller.
            Dim xmlReturn As System.Xml.XmlElement = xmlRpt.CreateElement("Division")
            xmlReturn.SetAttribute("ID", "div" & sID)

            ' Created now and appended at once so it sits first in the parent, but its Caption is
            ' only set after the input branches run.
            Dim xmlLabel As System.Xml.XmlElement
            ' Stays Nothing unless the operator is BETWEEN or NOT BETWEEN; the Nothing test near
            ' the end decides whether a second input is placed.
            Dim xmlInputEndValue As System.Xml.XmlElement = Nothing
            Dim xmlInput As System.Xml.XmlElement
            Dim xmlValidation As System.Xml.XmlElement
            Dim xmlValidation1 As System.Xml.XmlElement
            ' Lowercased with the invariant culture so the later comparisons against lowercase
            ' literals such as "in list" match however InvariantName is cased, and are not
            ' affected by locale casing rules.
            Dim sOperator As String = myOperator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture)

            ' Determine parent object for labels and values. If UseTable, use the Table object.
            ' Otherwise use the Divison object.
            Dim xmlClassObject As System.Xml.XmlElement
            ' In table mode the first Column always holds the caption label. When a second and
            ' third column are also wanted, this first one is marked as the small column.
            If bUseTable Then
                xmlClassObject = xmlRpt.CreateElement("Column")
                xmlClassObject.SetAttribute("Class", "paramColumn")
                ' The ID uses the iCol value before the increment, so a call entered with iCol=4
                ' names this column c{row}_4 and leaves iCol at 5.
                xmlClassObject.SetAttribute("ID", "c" & iRow.ToString & "_" & iCol.ToString)
                iCol += 1
                If bExtraColumn Then
                    ' Overwrites the Class just set, because SetAttribute replaces an existing
                    ' attribute of the same name.
                    xmlClassObject.SetAttribute("Class", "paramSmallColumn")
                End If
                xmlReturn.AppendChild(xmlClassObject)
            Else
                ' Without a table, labels and inputs go straight into the Division, and iCol is
                ' left unchanged for the whole call.
                xmlClassObject = xmlReturn
            End If

            ' Add first label. Open parentheses is part of the caption.
            xmlLabel = xmlRpt.CreateElement("Label")
            xmlLabel.SetAttribute("Class", "paramCaption")
            ' Only the open parenthesis is kept for now; the caption text is joined to it after
            ' the inputs are built.
            Dim sLabelCaption As String = myOpenParentheses
            ' Appending before the Caption is set is harmless because the same element object is
            ' updated later.
            xmlClassObject.AppendChild(xmlLabel)

            ' Start second column?
            If bUseTable And bExtraColumn Then
                ' Starts the middle column, so the first input (appended near the end through
                ' xmlClassObject) lands here and not beside the label.
                xmlClassObject = xmlRpt.CreateElement("Column")
                xmlClassObject.SetAttribute("Class", "paramColumn")
                xmlClassObject.SetAttribute("ID", "c" & iRow.ToString & "_" & iCol.ToString)
                iCol += 1
                xmlReturn.AppendChild(xmlClassObject)
            End If

            ' Add Input object for value(s)
            Dim bMultiValueSelect As Boolean = False
            ' The drop-down path always builds a single-select list whose change refreshes another
            ' element, and it ignores myControlType completely.
            If Me.myIsDropDown Then
                ' Input SelectList (Value only)
                xmlInput = xmlRpt.CreateElement("InputSelectList")
                bMultiValueSelect = True
                xmlInput.SetAttribute("MultiSelect", "False")
                xmlInput.SetAttribute("InputRows", "1")
                xmlInput.SetAttribute("SaveInCookie", "True")
                xmlInput.SetAttribute("Class", "txta")

                ' Bit values get no blank entry, so the user must pick one of the listed values;
                ' every other category gets a blank item captioned with a localized resource
                ' string.
                If eDataCategory <> ahUtility.DataCategory.Bit Then
                    Dim localRm As New ahResourceManager("GarlanixAdHoc")
                    xmlInput.SetAttribute("IncludeBlank", "True")
                    xmlInput.SetAttribute("IncludeBlankCaption", localRm.GetResourceObject("SelectFromList"))
                End If
                ' Set even for Bit, where IncludeBlank is not enabled. It reads the first entry of
                ' myDefaultValues, so that collection must hold at least one entry on this path.
                xmlInput.SetAttribute("IncludeBlankValue", Me.myDefaultValues(0))

                Dim xmlDataLayer As System.Xml.XmlElement = xmlRpt.CreateElement("DataLayer")
                ' DefineDataLayer fills the layer first; the calculated columns below are appended
                ' after whatever it adds.
                Me.DefineDataLayer(xmlDataLayer)

                If eDataCategory = ahUtility.DataCategory.DateTime Then
                    ' Date values are passed through unformatted so the value stays in its raw
                    ' form; only the caption is formatted further down.
                    xmlInput.SetAttribute("OptionValueColumn", myOptionValueColumn)
                ElseIf eDataCategory = ahUtility.DataCategory.Bit Then
                    ' For a Bit value column the option value is replaced by a calculated column.
                    ' It compares the raw value with the two spellings "true" and "True". For a
                    ' column Active on a non-PostgreSQL database the formula reads
                    ' iif("@Data.Active~"="true" OR "@Data.Active~"="True",1,0); on PostgreSQL the
                    ' results are the literals true and false instead of 1 and 0.
                    Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                    If myDatabaseType <> ahUtility.DatabaseType.DB_TYPE_POSTGRESQL Then
                        xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myOptionValueColumn & "~""=""true"" OR ""@Data." & Me.myOptionValueColumn & "~""=""True"",1,0)")
                    Else
                        xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myOptionValueColumn & "~""=""true"" OR ""@Data." & Me.myOptionValueColumn & "~""=""True"",true,false)")
                    End If
                    ' The calculated column's ID "ccV" & sID is also the name the input uses as
                    ' its OptionValueColumn, so the two strings must stay identical.
                    xmlCalculated.SetAttribute("ID", "ccV" & Me.sID)
                    xmlDataLayer.AppendChild(xmlCalculated)
                    xmlInput.SetAttribute("OptionValueColumn", "ccV" & Me.sID)
                Else
                    xmlInput.SetAttribute("OptionValueColumn", Me.myOptionValueColumn)
                End If
                ' The caption treatment depends on the display column's own data type, which can
                ' differ from the category of the value column.
                Dim eDisplayColumnCategory As ahUtility.DataCategory = ahUtility.GetDataCategory(myDisplayColumn.DataType)

                If eDisplayColumnCategory = ahUtility.DataCategory.DateTime Then
                    Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                    ' When the value column and the display column are the same column, the
                    ' formula is built on myOptionValueColumn and reuses the "ccV" ID. Otherwise
                    ' it is built on myOptionCaptionColumn under the "ccD" ID, so a separate Bit
                    ' value column "ccV" cannot collide with it.
                    If myColumn.UniqueColumnAlias = myDisplayColumn.UniqueColumnAlias Then
                        ' Same as value column
                        If myIgnoreTime Then
                            xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myOptionValueColumn & "~""),vbShortDate)")
                        Else
                            xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myOptionValueColumn & "~""),vbGeneralDate)")
                        End If
                        xmlCalculated.SetAttribute("ID", "ccV" & Me.sID)
                        xmlDataLayer.AppendChild(xmlCalculated)
                        xmlInput.SetAttribute("OptionCaptionColumn", "ccV" & Me.sID)
                    Else
                        If myIgnoreTime Then
                            xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myOptionCaptionColumn & "~""),vbShortDate)")
                        Else
                            xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myOptionCaptionColumn & "~""),vbGeneralDate)")
                        End If
                        xmlCalculated.SetAttribute("ID", "ccD" & Me.sID)
                        xmlDataLayer.AppendChild(xmlCalculated)
                        xmlInput.SetAttribute("OptionCaptionColumn", "ccD" & Me.sID)
                    End If
                ElseIf eDisplayColumnCategory = ahUtility.DataCategory.Bit Then
                    ' These are the captions used when DefaultFormat matches none of the three
                    ' cases below, so an unknown format shows "1" or "0". The extra quotes make
                    ' each one a quoted string literal inside the formula.
                    Dim sTrueResultPart As String = """1"""
                    Dim sFalseResultPart As String = """0"""
                    Select Case myDisplayColumn.DefaultFormat
                        Case "Yes/No"
                            sTrueResultPart = """Yes"""
                            sFalseResultPart = """No"""
                        Case "On/Off"
                            sTrueResultPart = """On"""
                            sFalseResultPart = """Off"""
                        Case "True/False"
                            sTrueResultPart = """True"""
                            sFalseResultPart = """False"""
                    End Select
                    Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                    ' With DefaultFormat "Yes/No" and caption column Paid, this yields
                    ' iif("@Data.Paid~"="true" OR "@Data.Paid~"="True","Yes","No").
                    xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myOptionCaptionColumn & "~""=""true"" OR ""@Data." & Me.myOptionCaptionColumn & "~""=""True""," & sTrueResultPart & "," & sFalseResultPart & ")")
                    xmlCalculated.SetAttribute("ID", "ccD" & Me.sID)
                    xmlDataLayer.AppendChild(xmlCalculated)
                    xmlInput.SetAttribute("OptionCaptionColumn", "ccD" & Me.sID)
                Else
                    xmlInput.SetAttribute("OptionCaptionColumn", Me.myOptionCaptionColumn)
                End If

                ' The data layer is attached only after all of its calculated columns have been
                ' added.
                xmlInput.AppendChild(xmlDataLayer)
                Dim xmlEventHandler As System.Xml.XmlElement = xmlRpt.CreateElement("EventHandler")
                xmlEventHandler.SetAttribute("DhtmlEvent", "onChange")
                xmlInput.AppendChild(xmlEventHandler)
                ' On change, the element named by myFilteredElementID is refreshed. The LinkParams
                ' pass the current rdReport request value along with that refresh.
                Dim xmlAction As System.Xml.XmlElement = xmlRpt.CreateElement("Action")
                xmlAction.SetAttribute("Type", "RefreshElement")
                xmlAction.SetAttribute("ElementID", myFilteredElementID)
                xmlEventHandler.AppendChild(xmlAction)
                Dim xmlLinkParams As System.Xml.XmlElement = xmlRpt.CreateElement("LinkParams")
                xmlLinkParams.SetAttribute("rdReport", "@Request.rdReport~")
                xmlAction.AppendChild(xmlLinkParams)

            Else
                ' Becomes True only for "dd" and "sl" lists on non-Bit DateTime, Numeric or Text
                ' data when myOfferAllOption is on. It then makes the data layer be wrapped in a
                ' union with a static select-all row.
                Dim bOfferAll As Boolean = False
                Select Case Me.myControlType
                    Case "tb"
                        ' Input Text-Box
                        xmlInput = xmlRpt.CreateElement("InputText")
                        xmlInput.SetAttribute("Class", "txt")
                    Case "nb"
                        ' Input Number-Box
                        xmlInput = xmlRpt.CreateElement("InputText")
                        xmlInput.SetAttribute("Class", "txt")
                        xmlInput.SetAttribute("Format", "General Number")
                    Case "cb"
                        ' Input Checkbox
                        xmlInput = xmlRpt.CreateElement("InputCheckbox")
                        xmlInput.SetAttribute("Class", "txt")
                        ' A checked box submits "1"; nothing else sets the value of the checked
                        ' state.
                        xmlInput.SetAttribute("CheckedValue", "1")
                    Case "db"
                        ' Input Date-Box
                        xmlInput = xmlRpt.CreateElement("InputDate")
                        xmlInput.SetAttribute("Class", "dt")
                        xmlInput.SetAttribute("CalendarLinkClass", "none")
                        xmlInput.SetAttribute("CalendarLink", "calendar.gif")
                        xmlInput.SetAttribute("CalendarLinkType", "Image")
                        xmlInput.SetAttribute("Format", "Short Date")
                        ' The date is shown in Short Date format but resubmitted using the
                        ' yyyy-MM-dd pattern, so the value that comes back does not depend on the
                        ' user's locale.
                        xmlInput.SetAttribute("InputDateReformat", "yyyy-MM-dd")
                    Case "ta"
                        ' Input Textarea
                        xmlInput = xmlRpt.CreateElement("InputTextArea")
                        ' A free-text area of eight rows, with no data layer and no option
                        ' columns.
                        xmlInput.SetAttribute("InputRows", "8")
                        xmlInput.SetAttribute("SaveInCookie", "True")
                    Case "dd", "ml", "sl"
                        ' Input SelectList
                        xmlInput = xmlRpt.CreateElement("InputSelectList")
                        bMultiValueSelect = True
                        Select Case myControlType
                            Case "dd"
                                xmlInput.SetAttribute("MultiSelect", "False")
                                xmlInput.SetAttribute("InputRows", "1")
                                xmlInput.SetAttribute("Class", "txta")
                                If eDataCategory <> ahUtility.DataCategory.Bit Then
                                    Dim localRm As New ahResourceManager("GarlanixAdHoc")
                                    ' On a drop-down, the select-all row takes the place of the
                                    ' blank entry: IncludeBlank is set only when the offer-all
                                    ' option does not apply.
                                    If myOfferAllOption = True And (eDataCategory = ahUtility.DataCategory.DateTime Or eDataCategory = ahUtility.DataCategory.Numeric Or eDataCategory = ahUtility.DataCategory.Text) Then
                                        bOfferAll = True
                                    Else
                                        xmlInput.SetAttribute("IncludeBlank", "True")
                                        xmlInput.SetAttribute("IncludeBlankCaption", localRm.GetResourceObject("SelectFromList"))
                                    End If
                                End If

                            ' This is the only list code here that allows several selections at
                            ' once.
                            Case "ml"
                                xmlInput.SetAttribute("MultiSelect", "True")
                                xmlInput.SetAttribute("InputRows", "8")
                                xmlInput.SetAttribute("Class", "txta wideListbox")
                            Case "sl"
                                'Always multi-value select for Is in List/ Is not in List
                                xmlInput.SetAttribute("MultiSelect", "False")
                                xmlInput.SetAttribute("InputRows", "8")
                                xmlInput.SetAttribute("Class", "txta wideListbox")
                                ' "sl" never gets a blank entry. It can only gain the select-all
                                ' row.
                                If eDataCategory <> ahUtility.DataCategory.Bit Then
                                    If myOfferAllOption = True And (eDataCategory = ahUtility.DataCategory.DateTime Or eDataCategory = ahUtility.DataCategory.Numeric Or eDataCategory = ahUtility.DataCategory.Text) Then
                                        bOfferAll = True
                                    End If
                                End If
                        End Select
                        xmlInput.SetAttribute("SaveInCookie", "True")

                        ' sValueColumnAlias and sDisplayColumnAlias record the column names
                        ' finally chosen for value and caption, because the offer-all step below
                        ' needs them as attribute names on its static row.
                        Dim xmlDataLayer As System.Xml.XmlElement = xmlRpt.CreateElement("DataLayer")
                        Me.DefineDataLayer(xmlDataLayer)
                        Dim sDisplayColumnAlias As String = ""
                        Dim sValueColumnAlias As String = ""
                        ' Cascading operators read value and caption from the separate option
                        ' columns. All other operators use myColumn's alias for both.
                        If sOperator = "in cascading list" Or sOperator = "not in cascading list" Then

                            If eDataCategory = ahUtility.DataCategory.DateTime Then
                                xmlInput.SetAttribute("OptionValueColumn", Me.myOptionValueColumn)
                                sValueColumnAlias = myOptionValueColumn
                            ElseIf eDataCategory = ahUtility.DataCategory.Bit Then
                                Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                                If myDatabaseType <> ahUtility.DatabaseType.DB_TYPE_POSTGRESQL Then
                                    xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myOptionValueColumn & "~""=""true"" OR ""@Data." & Me.myOptionValueColumn & "~""=""True"",1,0)")
                                Else
                                    xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myOptionValueColumn & "~""=""true"" OR ""@Data." & Me.myOptionValueColumn & "~""=""True"",true,false)")
                                End If
                                xmlCalculated.SetAttribute("ID", "ccV" & Me.sID)
                                xmlDataLayer.AppendChild(xmlCalculated)
                                xmlInput.SetAttribute("OptionValueColumn", "ccV" & Me.sID)
                                sValueColumnAlias = "ccV" & Me.sID
                            Else
                                xmlInput.SetAttribute("OptionValueColumn", Me.myOptionValueColumn)
                                sValueColumnAlias = myOptionValueColumn
                            End If
                            Dim eDisplayColumnCategory As ahUtility.DataCategory = ahUtility.GetDataCategory(myDisplayColumn.DataType)

                            If eDisplayColumnCategory = ahUtility.DataCategory.DateTime Then
                                Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                                If myColumn.UniqueColumnAlias = myDisplayColumn.UniqueColumnAlias Then
                                    ' Same as value column
                                    If myIgnoreTime Then
                                        xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myOptionValueColumn & "~""),vbShortDate)")
                                    Else
                                        xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myOptionValueColumn & "~""),vbGeneralDate)")
                                    End If
                                    xmlCalculated.SetAttribute("ID", "ccV" & Me.sID)
                                    xmlDataLayer.AppendChild(xmlCalculated)
                                    xmlInput.SetAttribute("OptionCaptionColumn", "ccV" & Me.sID)
                                    sDisplayColumnAlias = "ccV" & Me.sID
                                Else
                                    If myIgnoreTime Then
                                        xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myOptionCaptionColumn & "~""),vbShortDate)")
                                    Else
                                        xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myOptionCaptionColumn & "~""),vbGeneralDate)")
                                    End If
                                    xmlCalculated.SetAttribute("ID", "ccD" & Me.sID)
                                    xmlDataLayer.AppendChild(xmlCalculated)
                                    xmlInput.SetAttribute("OptionCaptionColumn", "ccD" & Me.sID)
                                    sDisplayColumnAlias = "ccD" & Me.sID
                                End If
                            ElseIf eDisplayColumnCategory = ahUtility.DataCategory.Bit Then
                                Dim sTrueResultPart As String = """1"""
                                Dim sFalseResultPart As String = """0"""
                                Select Case myDisplayColumn.DefaultFormat
                                    Case "Yes/No"
                                        sTrueResultPart = """Yes"""
                                        sFalseResultPart = """No"""
                                    Case "On/Off"
                                        sTrueResultPart = """On"""
                                        sFalseResultPart = """Off"""
                                    Case "True/False"
                                        sTrueResultPart = """True"""
                                        sFalseResultPart = """False"""
                                End Select
                                Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                                xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myOptionCaptionColumn & "~""=""true"" OR ""@Data." & Me.myOptionCaptionColumn & "~""=""True""," & sTrueResultPart & "," & sFalseResultPart & ")")
                                xmlCalculated.SetAttribute("ID", "ccD" & Me.sID)
                                xmlDataLayer.AppendChild(xmlCalculated)
                                xmlInput.SetAttribute("OptionCaptionColumn", "ccD" & Me.sID)
                                ' A Bit display column also gets a Required validation, so the
                                ' list cannot be submitted without a selection.
                                sDisplayColumnAlias = "ccD" & Me.sID

                                ' Add Required validation
                                ' "@Replace1~ You must select an option for the @Replace1~ parameter."
                                xmlValidation = xmlRpt.CreateElement("Validation")
                                xmlValidation.SetAttribute("Type", "Required")
                                Dim localRm As New ahResourceManager("GarlanixAdHoc")
                                ' The resource text's placeholder "@Replace1~" is replaced with
                                ' sDescription, so the message names this parameter.
                                xmlValidation.SetAttribute("ErrorMsg", localRm.GetResourceObject("ValidationParamRequired").Replace("@Replace1~", Me.sDescription))
                                xmlInput.AppendChild(xmlValidation)

                            Else
                                xmlInput.SetAttribute("OptionCaptionColumn", Me.myOptionCaptionColumn)
                                sDisplayColumnAlias = Me.myOptionCaptionColumn
                            End If
                        Else
                            ' Always use value column
                            If eDataCategory = ahUtility.DataCategory.DateTime Then
                                Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                                If myIgnoreTime Then
                                    xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myColumn.UniqueColumnAlias & "~""),vbShortDate)")
                                Else
                                    xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myColumn.UniqueColumnAlias & "~""),vbGeneralDate)")
                                End If
                                xmlCalculated.SetAttribute("ID", "ccV" & Me.sID)
                                xmlDataLayer.AppendChild(xmlCalculated)
                                xmlInput.SetAttribute("OptionValueColumn", Me.myColumn.UniqueColumnAlias)
                                xmlInput.SetAttribute("OptionCaptionColumn", "ccV" & Me.sID)
                                sValueColumnAlias = myColumn.UniqueColumnAlias
                                sDisplayColumnAlias = "ccV" & Me.sID
                            ElseIf eDataCategory = ahUtility.DataCategory.Bit Then
                                ' For Bit, two calculated columns are added: "ccV" holds 1/0 (or
                                ' true/false on PostgreSQL) as the value, and "ccD" holds the
                                ' caption chosen by myColumn.DefaultFormat.
                                Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                                If myDatabaseType <> ahUtility.DatabaseType.DB_TYPE_POSTGRESQL Then
                                    xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myColumn.UniqueColumnAlias & "~""=""true"" OR ""@Data." & Me.myColumn.UniqueColumnAlias & "~""=""True"",1,0)")
                                Else
                                    xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myColumn.UniqueColumnAlias & "~""=""true"" OR ""@Data." & Me.myColumn.UniqueColumnAlias & "~""=""True"",true,false)")
                                End If
                                xmlCalculated.SetAttribute("ID", "ccV" & Me.sID)
                                xmlDataLayer.AppendChild(xmlCalculated)
                                xmlInput.SetAttribute("OptionValueColumn", "ccV" & Me.sID)
                                sValueColumnAlias = "ccV" & Me.sID

                                Dim sTrueResultPart As String = """1"""
                                Dim sFalseResultPart As String = """0"""
                                Select Case myColumn.DefaultFormat
                                    Case "Yes/No"
                                        sTrueResultPart = """Yes"""
                                        sFalseResultPart = """No"""
                                    Case "On/Off"
                                        sTrueResultPart = """On"""
                                        sFalseResultPart = """Off"""
                                    Case "True/False"
                                        sTrueResultPart = """True"""
                                        sFalseResultPart = """False"""
                                End Select
                                xmlCalculated = xmlRpt.CreateElement("CalculatedColumn")
                                xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myColumn.UniqueColumnAlias & "~""=""true"" OR ""@Data." & Me.myColumn.UniqueColumnAlias & "~""=""True""," & sTrueResultPart & "," & sFalseResultPart & ")")
                                xmlCalculated.SetAttribute("ID", "ccD" & Me.sID)
                                xmlDataLayer.AppendChild(xmlCalculated)
                                xmlInput.SetAttribute("OptionCaptionColumn", "ccD" & Me.sID)
                                sDisplayColumnAlias = "ccD" & Me.sID

                                ' Add Required validation
                                ' "@Replace1~ You must select an option for the @Replace1~ parameter."
                                xmlValidation = xmlRpt.CreateElement("Validation")
                                xmlValidation.SetAttribute("Type", "Required")
                                Dim localRm As New ahResourceManager("GarlanixAdHoc")
                                xmlValidation.SetAttribute("ErrorMsg", localRm.GetResourceObject("ValidationParamRequired").Replace("@Replace1~", Me.sDescription))
                                xmlInput.AppendChild(xmlValidation)
                            Else
                                xmlInput.SetAttribute("OptionValueColumn", Me.myColumn.UniqueColumnAlias)
                                xmlInput.SetAttribute("OptionCaptionColumn", Me.myColumn.UniqueColumnAlias)
                                sValueColumnAlias = myColumn.UniqueColumnAlias
                                sDisplayColumnAlias = myColumn.UniqueColumnAlias
                            End If
                        End If
                        ' The offer-all step builds a static layer whose single row holds the
                        ' category's blank value from
                        ' ahUtility.GetDefaultBlankValueForAskParameters and the localized
                        ' select-all caption. It then unions the real data layer into it, so the
                        ' list shows the select-all row alongside the data rows.
                        If bOfferAll Then
                            'add option to return all select options
                            If sValueColumnAlias = sDisplayColumnAlias Then
                                'add calculated column, same value
                                sDisplayColumnAlias = "cc" & sValueColumnAlias & sID
                                Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                                xmlCalculated.SetAttribute("Formula", """@Data." & sValueColumnAlias & "~""")
                                xmlCalculated.SetAttribute("ID", sDisplayColumnAlias)
                                xmlDataLayer.AppendChild(xmlCalculated)
                                xmlInput.SetAttribute("OptionCaptionColumn", sDisplayColumnAlias)
                            End If
                            Dim localRm As New ahResourceManager("GarlanixAdHoc")
                            Dim xmlDataLayer2 As System.Xml.XmlElement = xmlRpt.CreateElement("DataLayer")
                            xmlDataLayer2.SetAttribute("Type", "Static")
                            xmlDataLayer2.SetAttribute("ID", "dlSt" & Me.sID)
                            Dim xmlStaticDataRow As System.Xml.XmlElement = xmlRpt.CreateElement("StaticDataRow")
                            ' The static row's attribute names must match the value and caption
                            ' column names used by the data rows, so that the union lines the
                            ' columns up.
                            xmlStaticDataRow.SetAttribute(sValueColumnAlias, ahUtility.GetDefaultBlankValueForAskParameters(eDataCategory))
                            xmlStaticDataRow.SetAttribute(sDisplayColumnAlias, localRm.GetResourceObject("AskParamSelectAll"))
                            xmlDataLayer2.AppendChild(xmlStaticDataRow)
                            xmlStaticDataRow = xmlRpt.CreateElement("Join")
                            xmlStaticDataRow.SetAttribute("JoinType", "Union")
                            xmlStaticDataRow.SetAttribute("ID", "dlJn" & Me.sID)
                            ' The original data layer becomes the Join's child, so in this branch
                            ' it is never appended directly to the input.
                            xmlStaticDataRow.AppendChild(xmlDataLayer)
                            xmlDataLayer2.AppendChild(xmlStaticDataRow)
                            xmlInput.AppendChild(xmlDataLayer2)
                        Else
                            ' Without offer-all, the data layer filled above is attached
                            ' unchanged.
                            xmlInput.AppendChild(xmlDataLayer)
                        End If

                    ' Any other control type is derived from the operator first and the data
                    ' category second. IN and NOT IN get list or textarea inputs, and otherwise
                    ' DateTime gets a date box, Numeric a number text box and everything else a
                    ' plain text box.
                    Case Else
                        If Me.myOperator.Syntax = "IN" Or Me.myOperator.Syntax = "NOT IN" Then
                            If sOperator = "in list" Or sOperator = "not in list" Then
                                ' Input SelectList (Value & Caption)
                                xmlInput = xmlRpt.CreateElement("InputSelectList")
                                bMultiValueSelect = True
                                ' For plain list operators, value and caption are both myColumn's
                                ' alias, with no calculated columns.
                                xmlInput.SetAttribute("OptionCaptionColumn", Me.myColumn.UniqueColumnAlias)
                                xmlInput.SetAttribute("OptionValueColumn", Me.myColumn.UniqueColumnAlias)
                                xmlInput.SetAttribute("MultiSelect", "True")
                                xmlInput.SetAttribute("InputRows", "8")
                                xmlInput.SetAttribute("SaveInCookie", "True")
                                Dim xmlDataLayer As System.Xml.XmlElement = xmlRpt.CreateElement("DataLayer")
                                Me.DefineDataLayer(xmlDataLayer)
                                xmlInput.AppendChild(xmlDataLayer)
                            ElseIf sOperator = "in cascading list" Or sOperator = "not in cascading list" Then
                                xmlInput = xmlRpt.CreateElement("InputSelectList")
                                bMultiValueSelect = True
                                xmlInput.SetAttribute("OptionValueColumn", Me.myOptionValueColumn)
                                xmlInput.SetAttribute("MultiSelect", "True")
                                xmlInput.SetAttribute("InputRows", "8")
                                xmlInput.SetAttribute("SaveInCookie", "True")
                                xmlInput.SetAttribute("Class", "txta wideListbox")
                                Dim xmlDataLayer As System.Xml.XmlElement = xmlRpt.CreateElement("DataLayer")
                                Me.DefineDataLayer(xmlDataLayer)
                                ' Here the date caption column is named "cc" & sID, not "ccV" or
                                ' "ccD", and it is built from myOptionCaptionColumn.
                                If eDataCategory = ahUtility.DataCategory.DateTime Then
                                    Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                                    If myIgnoreTime Then
                                        xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myOptionCaptionColumn & "~""),vbShortDate)")
                                    Else
                                        xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myOptionCaptionColumn & "~""),vbGeneralDate)")
                                    End If
                                    xmlCalculated.SetAttribute("ID", "cc" & Me.sID)
                                    xmlDataLayer.AppendChild(xmlCalculated)
                                    xmlInput.SetAttribute("OptionCaptionColumn", "cc" & Me.sID)
                                ElseIf eDataCategory = ahUtility.DataCategory.Bit Then
                                    Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                                    If myDatabaseType <> ahUtility.DatabaseType.DB_TYPE_POSTGRESQL Then
                                        xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myOptionValueColumn & "~""=""true"" OR ""@Data." & Me.myOptionValueColumn & "~""=""True"",1,0)")
                                    Else
                                        xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myOptionValueColumn & "~""=""true"" OR ""@Data." & Me.myOptionValueColumn & "~""=""True"",true,false)")
                                    End If
                                    xmlCalculated.SetAttribute("ID", "ccV" & Me.sID)
                                    xmlDataLayer.AppendChild(xmlCalculated)
                                    xmlInput.SetAttribute("OptionValueColumn", "ccV" & Me.sID)

                                    Dim sTrueResultPart As String = """1"""
                                    Dim sFalseResultPart As String = """0"""
                                    ' In this branch the caption labels follow
                                    ' myDisplayColumn.DefaultFormat, while the value formula is
                                    ' built on myOptionValueColumn.
                                    Select Case myDisplayColumn.DefaultFormat
                                        Case "Yes/No"
                                            sTrueResultPart = """Yes"""
                                            sFalseResultPart = """No"""
                                        Case "On/Off"
                                            sTrueResultPart = """On"""
                                            sFalseResultPart = """Off"""
                                        Case "True/False"
                                            sTrueResultPart = """True"""
                                            sFalseResultPart = """False"""
                                    End Select
                                    xmlCalculated = xmlRpt.CreateElement("CalculatedColumn")
                                    xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myOptionCaptionColumn & "~""=""true"" OR ""@Data." & Me.myOptionCaptionColumn & "~""=""True""," & sTrueResultPart & "," & sFalseResultPart & ")")
                                    xmlCalculated.SetAttribute("ID", "ccD" & Me.sID)
                                    xmlDataLayer.AppendChild(xmlCalculated)
                                    xmlInput.SetAttribute("OptionCaptionColumn", "ccD" & Me.sID)

                                    ' Add Required validation
                                    ' "@Replace1~ You must select an option for the @Replace1~ parameter."
                                    xmlValidation = xmlRpt.CreateElement("Validation")
                                    xmlValidation.SetAttribute("Type", "Required")
                                    Dim localRm As New ahResourceManager("GarlanixAdHoc")
                                    xmlValidation.SetAttribute("ErrorMsg", localRm.GetResourceObject("ValidationParamRequired").Replace("@Replace1~", Me.sDescription))
                                    xmlInput.AppendChild(xmlValidation)

                                Else
                                    xmlInput.SetAttribute("OptionCaptionColumn", Me.myOptionCaptionColumn)
                                End If
                                xmlInput.AppendChild(xmlDataLayer)
                            Else
                                ' IN or NOT IN operators with any other name fall back to a
                                ' free-text area of eight rows.
                                xmlInput = xmlRpt.CreateElement("InputTextArea")
                                xmlInput.SetAttribute("InputRows", "8")
                                xmlInput.SetAttribute("SaveInCookie", "True")
                            End If
                        ElseIf ahUtility.DataCategory.DateTime = eDataCategory Then
                            xmlInput = xmlRpt.CreateElement("InputDate")
                            xmlInput.SetAttribute("Class", "dt")

                            xmlInput.SetAttribute("CalendarLinkClass", "none")
                            xmlInput.SetAttribute("CalendarLink", "calendar.gif")
                            xmlInput.SetAttribute("CalendarLinkType", "Image")
                            xmlInput.SetAttribute("Format", "Short Date")
                            xmlInput.SetAttribute("InputDateReformat", "yyyy-MM-dd")
                        ElseIf ahUtility.DataCategory.Numeric = eDataCategory Then
                            xmlInput = xmlRpt.CreateElement("InputText")
                            xmlInput.SetAttribute("Class", "txt")
                            xmlInput.SetAttribute("Format", "General Number")
                        Else
                            xmlInput = xmlRpt.CreateElement("InputText")
                            xmlInput.SetAttribute("Class", "txt")
                        End If
                End Select
            End If

            ' The caption is the open parenthesis, a space and sCaption: "(" with "Region" gives
            ' "( Region", and an empty parenthesis gives " Region".
            xmlLabel.SetAttribute("Caption", sLabelCaption & " " & Me.sCaption)
            ' Add attributes for first value Input object
            xmlInput.SetAttribute("Tooltip", Me.sCaption)
            ' A range operator needs two values. The first input takes sID & "A" and the second
            ' sID & "B", so sID "p1" gives p1A and p1B. DefaultValue refills the input from the
            ' matching request token.
            If Me.myOperator.Syntax = "BETWEEN" Or Me.myOperator.Syntax = "NOT BETWEEN" Then
                xmlInput.SetAttribute("ID", Me.sID & "A")
                xmlInput.SetAttribute("DefaultValue", "@Request." & Me.sID & "A~")
            Else
                xmlInput.SetAttribute("ID", Me.sID)
                xmlInput.SetAttribute("DefaultValue", "@Request." & Me.sID & "~")
            End If

            ' This block always runs after the input is built, so the Class set here for IN and
            ' NOT IN overrides the Class each branch chose earlier.
            If ahUtility.DataCategory.Numeric = eDataCategory Then
                xmlInput.SetAttribute("CaptionClass", "rtxtCaption")
                If myOperator.Syntax = "IN" Or Me.myOperator.Syntax = "NOT IN" Then
                    If bMultiValueSelect Then
                        xmlInput.SetAttribute("Class", "txta")
                    Else
                        xmlInput.SetAttribute("Class", "txt")
                    End If
                End If
                ' Add Numeric validation
                ' "@Replace1~ must be a valid number."
                Dim localRm As New ahResourceManager("GarlanixAdHoc")
                ' The Numeric check is skipped for "in list" and "not in list", whose input may
                ' hold several selected values. The Required check below is added for every
                ' numeric parameter.
                If myOperator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture) <> "in list" And myOperator.InvariantName.ToLower(System.Globalization.CultureInfo.InvariantCulture) <> "not in list" Then
                    xmlValidation = xmlRpt.CreateElement("Validation")
                    xmlValidation.SetAttribute("Type", "Numeric")
                    xmlValidation.SetAttribute("ErrorMsg", localRm.GetResourceObject("ValidationParamNumeric").Replace("@Replace1~", Me.sDescription))
                    xmlInput.AppendChild(xmlValidation)
                End If

                ' Add Required validation
                ' "You must enter a value for the @Replace1~ parameter."
                xmlValidation1 = xmlRpt.CreateElement("Validation")
                xmlValidation1.SetAttribute("Type", "Required")
                xmlValidation1.SetAttribute("ErrorMsg", localRm.GetResourceObject("ValidationParamRequired1").Replace("@Replace1~", Me.sDescription))
                xmlInput.AppendChild(xmlValidation1)
            ElseIf ahUtility.DataCategory.DateTime = eDataCategory Then
                xmlInput.SetAttribute("CaptionClass", "rtxtCaption")
                If myOperator.Syntax = "IN" Or Me.myOperator.Syntax = "NOT IN" Then
                    If bMultiValueSelect Then
                        xmlInput.SetAttribute("Class", "txta")
                    Else
                        xmlInput.SetAttribute("Class", "txt")
                    End If
                End If
                ' Add Date validation
                ' "@Replace1~ must be a valid date."
                Dim localRm As New ahResourceManager("GarlanixAdHoc")
                ' Values from "dd", "ml" and "sl" lists are formatted captions rather than typed
                ' dates, so the Date check is skipped for them; every other control gets it.
                Select Case myControlType
                    Case "dd", "ml", "sl" ' It's just text
                    Case Else
                        xmlValidation = xmlRpt.CreateElement("Validation")
                        xmlValidation.SetAttribute("Type", "Date")
                        xmlValidation.SetAttribute("ErrorMsg", localRm.GetResourceObject("ValidationParamDate").Replace("@Replace1~", Me.sDescription))
                        ' The lower bound is parsed with the invariant culture and then written in
                        ' the current culture's short date form, so it matches what the user
                        ' types.
                        xmlValidation.SetAttribute("RangeStart", DateTime.Parse("1753-01-01", CultureInfo.InvariantCulture).ToShortDateString)
                        xmlInput.AppendChild(xmlValidation)

                End Select
                ' Add Required validation
                ' "You must enter a value for the @Replace1~ parameter."
                xmlValidation1 = xmlRpt.CreateElement("Validation")
                xmlValidation1.SetAttribute("Type", "Required")
                xmlValidation1.SetAttribute("ErrorMsg", localRm.GetResourceObject("ValidationParamRequired1").Replace("@Replace1~", Me.sDescription))
                xmlInput.AppendChild(xmlValidation1)
            Else
                ' Categories other than Numeric and DateTime get a caption class but no validation
                ' of any kind.
                xmlInput.SetAttribute("CaptionClass", "rtxtCaption")
                If myOperator.Syntax = "IN" Or Me.myOperator.Syntax = "NOT IN" Then
                    If bMultiValueSelect Then
                        xmlInput.SetAttribute("Class", "txta")
                    Else
                        xmlInput.SetAttribute("Class", "txt")
                    End If
                End If
            End If
            ' End of first Input object

            ' Should we add second Input object?
            If Me.myOperator.Syntax = "BETWEEN" Or Me.myOperator.Syntax = "NOT BETWEEN" Then
                Select Case myControlType
                    Case "tb"
                        xmlInputEndValue = xmlRpt.CreateElement("InputText")
                        xmlInputEndValue.SetAttribute("Class", "txt")
                    Case "nb"
                        xmlInputEndValue = xmlRpt.CreateElement("InputText")
                        xmlInputEndValue.SetAttribute("Class", "txt")
                        xmlInputEndValue.SetAttribute("Format", "General Number")
                    Case "db"
                        xmlInputEndValue = xmlRpt.CreateElement("InputDate")
                        xmlInputEndValue.SetAttribute("Class", "dt")

                        xmlInputEndValue.SetAttribute("CalendarLinkClass", "none")
                        xmlInputEndValue.SetAttribute("CalendarLink", "calendar.gif")
                        xmlInputEndValue.SetAttribute("CalendarLinkType", "Image")
                        xmlInputEndValue.SetAttribute("Format", "Short Date")
                        xmlInputEndValue.SetAttribute("InputDateReformat", "yyyy-MM-dd")
                    ' The second list always shows myColumn's values. It does not use the option
                    ' or display columns, and it never gets the select-all row.
                    Case "dd", "sl"
                        xmlInputEndValue = xmlRpt.CreateElement("InputSelectList")
                        bMultiValueSelect = True
                        Select Case myControlType
                            Case "dd"
                                xmlInputEndValue.SetAttribute("MultiSelect", "False")
                                xmlInputEndValue.SetAttribute("InputRows", "1")
                                xmlInputEndValue.SetAttribute("Class", "txta wideListbox")
                                If eDataCategory <> ahUtility.DataCategory.Bit Then
                                    Dim localRm As New ahResourceManager("GarlanixAdHoc")
                                    xmlInputEndValue.SetAttribute("IncludeBlank", "True")
                                    xmlInputEndValue.SetAttribute("IncludeBlankCaption", localRm.GetResourceObject("SelectFromList"))
                                End If
                            Case "sl"
                                xmlInputEndValue.SetAttribute("MultiSelect", "False")
                                xmlInputEndValue.SetAttribute("InputRows", "8")
                                xmlInputEndValue.SetAttribute("Class", "txta")
                        End Select
                        xmlInputEndValue.SetAttribute("SaveInCookie", "True")

                        Dim xmlDataLayer As System.Xml.XmlElement = xmlRpt.CreateElement("DataLayer")
                        Me.DefineDataLayer(xmlDataLayer)

                        If eDataCategory = ahUtility.DataCategory.DateTime Then
                            Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                            If myIgnoreTime Then
                                ' The date caption is formatted from myColumn's alias, while the
                                ' value stays the raw column.
                                xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myColumn.UniqueColumnAlias & "~""),vbShortDate)")
                            Else
                                xmlCalculated.SetAttribute("Formula", "FormatDateTime(CXmlDate(""@Data." & Me.myColumn.UniqueColumnAlias & "~""),vbGeneralDate)")
                            End If
                            xmlCalculated.SetAttribute("ID", "ccV" & Me.sID)
                            xmlDataLayer.AppendChild(xmlCalculated)
                            xmlInputEndValue.SetAttribute("OptionValueColumn", Me.myColumn.UniqueColumnAlias)
                            xmlInputEndValue.SetAttribute("OptionCaptionColumn", "ccV" & Me.sID)
                        ElseIf eDataCategory = ahUtility.DataCategory.Bit Then
                            ' Same Bit pair as the first input: "ccV" holds the value, and "ccD"
                            ' holds the label chosen by myColumn.DefaultFormat.
                            Dim xmlCalculated As System.Xml.XmlElement = xmlRpt.CreateElement("CalculatedColumn")
                            If myDatabaseType <> ahUtility.DatabaseType.DB_TYPE_POSTGRESQL Then
                                xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myColumn.UniqueColumnAlias & "~""=""true"" OR ""@Data." & Me.myColumn.UniqueColumnAlias & "~""=""True"",1,0)")
                            Else
                                xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myColumn.UniqueColumnAlias & "~""=""true"" OR ""@Data." & Me.myColumn.UniqueColumnAlias & "~""=""True"",true,false)")
                            End If
                            xmlCalculated.SetAttribute("ID", "ccV" & Me.sID)
                            xmlDataLayer.AppendChild(xmlCalculated)
                            xmlInputEndValue.SetAttribute("OptionValueColumn", "ccV" & Me.sID)

                            Dim sTrueResultPart As String = """1"""
                            Dim sFalseResultPart As String = """0"""
                            Select Case myColumn.DefaultFormat
                                Case "Yes/No"
                                    sTrueResultPart = """Yes"""
                                    sFalseResultPart = """No"""
                                Case "On/Off"
                                    sTrueResultPart = """On"""
                                    sFalseResultPart = """Off"""
                                Case "True/False"
                                    sTrueResultPart = """True"""
                                    sFalseResultPart = """False"""
                            End Select
                            xmlCalculated = xmlRpt.CreateElement("CalculatedColumn")
                            xmlCalculated.SetAttribute("Formula", "iif(""@Data." & Me.myColumn.UniqueColumnAlias & "~""=""true"" OR ""@Data." & Me.myColumn.UniqueColumnAlias & "~""=""True""," & sTrueResultPart & "," & sFalseResultPart & ")")
                            xmlCalculated.SetAttribute("ID", "ccD" & Me.sID)
                            xmlDataLayer.AppendChild(xmlCalculated)
                            xmlInputEndValue.SetAttribute("OptionCaptionColumn", "ccD" & Me.sID)

                            ' Add Required validation
                            ' "@Replace1~ You must select an option for the @Replace1~ parameter."
                            xmlValidation = xmlRpt.CreateElement("Validation")
                            xmlValidation.SetAttribute("Type", "Required")
                            Dim localRm As New ahResourceManager("GarlanixAdHoc")
                            xmlValidation.SetAttribute("ErrorMsg", localRm.GetResourceObject("ValidationParamRequired").Replace("@Replace1~", Me.sDescription))
                            xmlInputEndValue.AppendChild(xmlValidation)
                        Else
                            xmlInputEndValue.SetAttribute("OptionValueColumn", Me.myColumn.UniqueColumnAlias)
                            xmlInputEndValue.SetAttribute("OptionCaptionColumn", Me.myColumn.UniqueColumnAlias)
                        End If
                        xmlInputEndValue.AppendChild(xmlDataLayer)

                    ' Control types without a case of their own get a date box, a number box or a
                    ' text box according to the data category.
                    Case Else
                        If ahUtility.DataCategory.DateTime = eDataCategory Then
                            xmlInputEndValue = xmlRpt.CreateElement("InputDate")
                            xmlInputEndValue.SetAttribute("Class", "dt")
                            xmlInputEndValue.SetAttribute("CalendarLinkClass", "none")
                            xmlInputEndValue.SetAttribute("CalendarLink", "calendar.gif")
                            xmlInputEndValue.SetAttribute("CalendarLinkType", "Image")
                            xmlInputEndValue.SetAttribute("Format", "Short Date")
                            xmlInputEndValue.SetAttribute("InputDateReformat", "yyyy-MM-dd")
                        Else
                            If ahUtility.DataCategory.Numeric = eDataCategory Then
                                xmlInputEndValue = xmlRpt.CreateElement("InputText")
                                xmlInputEndValue.SetAttribute("Class", "txt")
                                xmlInputEndValue.SetAttribute("Format", "General Number")
                            Else
                                xmlInputEndValue = xmlRpt.CreateElement("InputText")
                                xmlInputEndValue.SetAttribute("Class", "txt")
                            End If
                        End If
                End Select
                ' Add attributes for second value Input object
                xmlInputEndValue.SetAttribute("Caption", " and ")
                xmlInputEndValue.SetAttribute("ID", sID & "B")
                xmlInputEndValue.SetAttribute("DefaultValue", "@Request." & ID & "B~")
                ' The second input gets the same Numeric and Required checks as the first, except
                ' that there is no list-operator exception. Its caption uses the smaller class.
                If ahUtility.DataCategory.Numeric = eDataCategory Then
                    xmlInputEndValue.SetAttribute("CaptionClass", "rtxtCaptionSmall")

                    ' Add Numeric validation
                    ' "@Replace1~ must be a valid number."
                    Dim localRm As New ahResourceManager("GarlanixAdHoc")
                    xmlValidation = xmlRpt.CreateElement("Validation")
                    xmlValidation.SetAttribute("Type", "Numeric")
                    xmlValidation.SetAttribute("ErrorMsg", localRm.GetResourceObject("ValidationParamNumeric").Replace("@Replace1~", Me.sDescription))
                    xmlInputEndValue.AppendChild(xmlValidation)

                    ' Add Required validation
                    ' "You must enter a value for the @Replace1~ parameter."
                    xmlValidation1 = xmlRpt.CreateElement("Validation")
                    xmlValidation1.SetAttribute("Type", "Required")
                    xmlValidation1.SetAttribute("ErrorMsg", localRm.GetResourceObject("ValidationParamRequired1").Replace("@Replace1~", Me.sDescription))
                    xmlInputEndValue.AppendChild(xmlValidation1)

                ElseIf ahUtility.DataCategory.DateTime = eDataCategory Then
                    xmlInputEndValue.SetAttribute("CaptionClass", "rtxtCaptionSmall")

                    Dim localRm As New ahResourceManager("GarlanixAdHoc")
                    ' Add Date validation
                    ' "@Replace1~ must be a valid date."
                    Select Case myControlType
                        ' List-based second inputs carry formatted text, so they get no Date
                        ' check, just as for the first input.
                        Case "dd", "ml", "sl"
                        Case Else
                            xmlValidation = xmlRpt.CreateElement("Validation")
                            xmlValidation.SetAttribute("Type", "Date")
                            xmlValidation.SetAttribute("ErrorMsg", localRm.GetResourceObject("ValidationParamDate").Replace("@Replace1~", Me.sDescription))
                            xmlValidation.SetAttribute("RangeStart", DateTime.Parse("1753-01-01", CultureInfo.InvariantCulture).ToShortDateString)
                            xmlInputEndValue.AppendChild(xmlValidation)
                    End Select

                    ' Add Required validation
                    ' "You must enter a value for the @Replace1~ parameter."
                    xmlValidation1 = xmlRpt.CreateElement("Validation")
                    xmlValidation1.SetAttribute("Type", "Required")
                    xmlValidation1.SetAttribute("ErrorMsg", localRm.GetResourceObject("ValidationParamRequired1").Replace("@Replace1~", Me.sDescription))
                    xmlInputEndValue.AppendChild(xmlValidation1)

                Else
                    xmlInputEndValue.SetAttribute("CaptionClass", "rtxtCaptionSmall")
                End If
            End If    ' end of second Input object
            ' xmlClassObject is now the middle column in extra-column table mode, the only column
            ' in plain table mode, or the Division itself.
            xmlClassObject.AppendChild(xmlInput)

            ' Non-Nothing only on the range path, because each case of that Select assigns
            ' xmlInputEndValue.
            If Not (xmlInputEndValue Is Nothing) Then
                ' In extra-column table mode the second input gets a third column of its own, and
                ' iCol advances once more.
                If bUseTable And bExtraColumn Then
                    xmlClassObject = xmlRpt.CreateElement("Column")
                    xmlClassObject.SetAttribute("Class", "paramColumn")
                    xmlClassObject.SetAttribute("ID", "c" & iRow.ToString & "_" & iCol.ToString)
                    iCol += 1
                    xmlReturn.AppendChild(xmlClassObject)
                End If

                ' Without extra columns, the second input shares the parent of the first input.
                xmlClassObject.AppendChild(xmlInputEndValue)
            End If

            ' Add last paren if applicable
            If Me.myCloseParentheses <> String.Empty Then
                xmlLabel = xmlRpt.CreateElement("Label")
                xmlLabel.SetAttribute("Caption", Me.myCloseParentheses)
                xmlLabel.SetAttribute("Class", "paramCaption")
                xmlClassObject.AppendChild(xmlLabel)
            End If

            ' The Division is returned detached; its columns and controls are already in their
            ' final order.
            Return xmlReturn
        End Function

    End Class

#End Region

End Class
