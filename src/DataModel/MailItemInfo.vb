' Flattens a Redemption message item into a record of text fields, and turns that record into one
' NUL-separated string. GetMailItemInfo maps the item's message class to an IPMEnum value. It then
' fills the fields either from contact properties or from the ordinary sender, recipient and
' subject properties. GetMailItemMessage reads those fields back, adds a folder path supplied by
' the caller, and emits eleven fields, each followed by Chr(0). Dates are held as text in the
' fixed FoxPro.TTOC format, so they can be compared as plain strings. A failure while reading item
' properties is logged, and the partly filled record is still returned.
Imports Redemption

Namespace DataModel
    Public Class MailItemInfo

        ''' <summary>
        ''' Values are sent as their integers by GetMailItemMessage. IPMNote is 0 and IPMStickyNote
        ''' is 5. IPMDistList is set explicitly to 7, so no member has the value 6.
        ''' </summary>
        Public Enum IPMEnum
            IPMNote
            IPMAppointment
            IPMContact
            IPMTask
            IPMJournal
            IPMStickyNote
            IPMDistList = 7
        End Enum

        Private _itemClass As String
        Private _type As IPMEnum
        Private _sentTo As String
        Private _senderAddress As String
        Private _subject As String
        Private _senderName As String
        ''' <summary>
        ''' Holds the sent time as TTOC text, or an empty string when the item has no sent time.
        ''' </summary>
        Private _sentOn As String
        Private _numAttachments As Int32
        Private _modified As Date
        Private _item As RDOMail
        Private _id As String
        Private _destinationFolder As String

        Public Property ItemClass() As String
            Get
                Return _itemClass
            End Get
            Set(ByVal Value As String)
                _itemClass = Value
            End Set
        End Property

        Public Property Type() As IPMEnum
            Get
                Return _type
            End Get
            Set(ByVal value As IPMEnum)
                _type = value
            End Set
        End Property

        Public Property SentTo() As String
            Get
                Return _sentTo
            End Get
            Set(ByVal Value As String)
                _sentTo = Value
            End Set
        End Property

        Public Property SenderAddress() As String
            Get
                Return _senderAddress
            End Get
            Set(ByVal Value As String)
                _senderAddress = Value
            End Set
        End Property

        Public Property Subject() As String
            Get
                Return _subject
            End Get
            Set(ByVal Value As String)
                _subject = Value
            End Set
        End Property

        Public Property SenderName() As String
            Get
                Return _senderName
            End Get
            Set(ByVal Value As String)
                _senderName = Value
            End Set
        End Property

        Public Property SentOn() As String
            Get
                Return _sentOn
            End Get
            Set(ByVal Value As String)
                _sentOn = Value
            End Set
        End Property

        Public Property Modified() As Date
            Get
                Return _modified
            End Get
            Set(ByVal Value As Date)
                _modified = Value
            End Set
        End Property

        Public Property NumberOfAttachments() As Int32
            Get
                Return _numAttachments
            End Get
            Set(ByVal Value As Int32)
                _numAttachments = Value
            End Set
        End Property

        Public Property Item() As RDOMail
            Get
                Return _item
            End Get
            Set(ByVal Value As RDOMail)
                _item = Value
            End Set
        End Property

        Public Property ID() As String
            Get
                Return _id
            End Get
            Set(ByVal Value As String)
                _id = Value
            End Set
        End Property

        ''' <summary>
        ''' Every field, including the last, is followed by Chr(0), so splitting on NUL gives eleven
        ''' values plus an empty trailing one. Type is written as its number; a contact, for
        ''' example, gives "2". SentOn is parsed back to a Date and reformatted with TTOC. The
        ''' attachment count becomes .T. or .F.; with 3 attachments the last field is ".T.".
        ''' </summary>
        Public Shared Function GetMailItemMessage(ByVal mailItem As MailItemInfo, ByVal folderPath As String) As String
            'ID, Type, 
            Return _
                mailItem.ID + Chr(0) + _
                CInt(mailItem.Type).ToString() + Chr(0) + _
                mailItem.ItemClass + Chr(0) + _
                folderPath + Chr(0) + _
                mailItem.Subject + Chr(0) + _
                mailItem.SenderName + Chr(0) + _
                mailItem.SenderAddress + Chr(0) + _
                mailItem.SentTo + Chr(0) + _
                FoxPro.TTOC(CType(mailItem.SentOn, Date)) + Chr(0) + _
                FoxPro.TTOC(mailItem.Modified) + Chr(0) + _
                IIf(mailItem.NumberOfAttachments > 0, ".T.", ".F.") + Chr(0)
        End Function

        ''' <summary>
        ''' ID, ItemClass and Type are set before either try block, so they are filled even when
        ''' later property reads fail.
        ''' </summary>
        Public Shared Function GetMailItemInfo(ByVal item As RDOMail) As MailItemInfo
            Dim m As New MailItemInfo()
            m.ID = item.EntryID
            m.ItemClass = item.MessageClass
            ' Matching is exact, so a derived class such as IPM.Note.Custom falls to the Else
            ' branch and is treated as a note.
            If item.MessageClass = "IPM.Note" Then
                m.Type = IPMEnum.IPMNote
            ElseIf item.MessageClass = "IPM.Appointment" Then
                m.Type = IPMEnum.IPMAppointment
            ElseIf item.MessageClass = "IPM.Contact" Then
                m.Type = IPMEnum.IPMContact
            ElseIf item.MessageClass = "IPM.Task" Then
                m.Type = IPMEnum.IPMTask
            ElseIf item.MessageClass = "IPM.Journal" Then
                m.Type = IPMEnum.IPMJournal
            ElseIf item.MessageClass = "IPM.StickyNote" Then
                m.Type = IPMEnum.IPMStickyNote
            ElseIf item.MessageClass = "IPM.DistList" Then
                m.Type = IPMEnum.IPMDistList
            Else
                m.Type = IPMEnum.IPMNote
            End If

            ' Only contacts take the first branch. Every other type, including appointments and
            ' tasks, is read through the generic message properties.
            Select Case m.Type
                Case IPMEnum.IPMContact
                    Try
                        Dim contactItem As RDOContactItem = item

                        ' Each IIf turns a missing or empty property into "". IIf evaluates both
                        ' arms, so the property is read even when the test picks the empty string.
                        Dim name As String = IIf((contactItem.Subject Is Nothing) OrElse (contactItem.Subject.Length < 1), _
                                                 "", contactItem.Subject)

                        Dim email As String = IIf((contactItem.Email1Address Is Nothing) OrElse (contactItem.Email1Address.Length < 1), _
                             "", contactItem.Email1Address)
                        Dim fileAs As String = IIf((contactItem.FileAs Is Nothing) OrElse (contactItem.FileAs.Length < 1), _
                                                    "", contactItem.FileAs)

                        ' For contacts the record's fields are reused. SentTo carries the display
                        ' name, email and file-as joined by single spaces, so an empty part still
                        ' leaves its separator; a contact with only the email a@b gives " a@b ".
                        m.SentTo = name & " " & email & " " & fileAs

                        Dim workAddress As String = _
                            IIf((contactItem.BusinessAddress Is Nothing) OrElse (contactItem.BusinessAddress.Length < 1), _
                                                      "", contactItem.BusinessAddress)
                        Dim homeAddress As String = _
                            IIf((contactItem.HomeAddress Is Nothing) OrElse (contactItem.HomeAddress.Length < 1), _
                                                      "", contactItem.HomeAddress)
                        Dim postalAddress As String = _
                            IIf((contactItem.MailingAddress Is Nothing) OrElse (contactItem.MailingAddress.Length < 1), _
                                                      "", contactItem.MailingAddress)

                        ' SenderAddress carries the business, home and mailing addresses on three
                        ' lines, and a blank address leaves an empty line.
                        m.SenderAddress = workAddress & vbNewLine & homeAddress & vbNewLine & postalAddress

                        ' Subject carries the phone list. Only the business entry lacks a leading
                        ' space, so a business 1 and mobile 2 give "Business: 1 Mobile: 2", while
                        ' only a mobile 2 gives " Mobile: 2".
                        Dim busPhone As String = _
                            IIf((contactItem.BusinessTelephoneNumber Is Nothing) OrElse (contactItem.BusinessTelephoneNumber.Length < 1), _
                                                      "", "Business: " & contactItem.BusinessTelephoneNumber)
                        Dim carPhone As String = _
                            IIf((contactItem.CarTelephoneNumber Is Nothing) OrElse (contactItem.CarTelephoneNumber.Length < 1), _
                                                      "", " Car: " & contactItem.CarTelephoneNumber)
                        Dim faxPhone As String = _
                            IIf((contactItem.BusinessFaxNumber Is Nothing) OrElse (contactItem.BusinessFaxNumber.Length < 1), _
                                                     "", " Fax: " & contactItem.BusinessFaxNumber)
                        Dim homePhone As String = _
                            IIf((contactItem.HomeTelephoneNumber Is Nothing) OrElse (contactItem.HomeTelephoneNumber.Length < 1), _
                                                     "", " Home: " & contactItem.HomeTelephoneNumber)
                        Dim mobilePhone As String = _
                            IIf((contactItem.MobileTelephoneNumber Is Nothing) OrElse (contactItem.MobileTelephoneNumber.Length < 1), _
                                                     "", " Mobile: " & contactItem.MobileTelephoneNumber)
                        m.Subject = busPhone & carPhone & faxPhone & homePhone & mobilePhone

                        m.SenderName = IIf(contactItem.Sender?.Name Is Nothing, "", contactItem.Sender?.Name)

                        ' Comparing a Date with Nothing tests for the default Date value, which is
                        ' taken as no sent time and stored as an empty string.
                        m.SentOn = IIf(contactItem.SentOn = Nothing, "", FoxPro.TTOC(contactItem.SentOn))
                        m.NumberOfAttachments = contactItem.Attachments.Count
                        m.Modified = IIf(contactItem.LastModificationTime = Nothing, Nothing, contactItem.LastModificationTime)

                        ' TTOC text is fixed-width with the year first, so string order follows
                        ' time order. A sent time equal to the zero-date text, or later than now,
                        ' is replaced by the modification time. An empty SentOn matches neither
                        ' test and stays empty.
                        If m.SentOn = "0000-00-00T00:00:00" Or m.SentOn > FoxPro.TTOC(Date.Now) Then
                            m.SentOn = FoxPro.TTOC(m.Modified)
                        End If

                    Catch ex As Exception
                        ' Only the message is logged, and m is returned with whatever fields were
                        ' set before the failure.
                        Logger.WriteToDiagnosticFile(ex.Message)
                    End Try
                Case Else
                    Try

                        m.Subject = IIf(item.Subject Is Nothing, "", item.Subject)

                        ' Sender?.Name yields Nothing when there is no sender, which becomes "".
                        m.SenderName = IIf(item.Sender?.Name Is Nothing, "", item.Sender?.Name)
                        m.SenderAddress = IIf(item.Sender?.Address Is Nothing, "", item.Sender?.Address)

                        m.SentTo = IIf(item.To Is Nothing, "", item.To)
                        m.SentOn = IIf(item.SentOn = Nothing, "", FoxPro.TTOC(item.SentOn))

                        m.NumberOfAttachments = item.Attachments.Count
                        m.Modified = IIf(item.LastModificationTime = Nothing, Nothing, item.LastModificationTime)

                        If m.SentOn = "0000-00-00T00:00:00" Or m.SentOn > FoxPro.TTOC(Date.Now) Then
                            m.SentOn = FoxPro.TTOC(m.Modified)
                        End If

                    Catch ex As Exception
                        Logger.WriteToDiagnosticFile(ex.Message)
                    End Try

            End Select

            Return m
        End Function

    End Class
End Namespace
