' Holds one email-processing rule: which emails it applies to, how they are saved as PDF or TIF
' files, what is done to the email afterwards, and where failed emails go. The constructor gives
' every field a default, and the properties read and write the private fields one to one.
' IsAMonitoredFolder and IsAMatch decide whether a Redemption email in a given folder falls under
' the rule, by testing subject, body, recipients and sender in turn. ConditionsAsText and
' ActionsAsText turn the settings into readable sentences, AsXML writes one XML element per field,
' and CopyRuleTo copies the settings into another rule. With Option Strict Off, values of
' different types can be joined into text or passed on without explicit conversions, which AsXML
' relies on.
Option Strict Off
Option Explicit On

Imports Microsoft.Office.Interop.Word
Imports ElnetoShared

Namespace SaveAsPDFPro.SaveAsPDFShared
''' <summary>
''' Each instance is one rule. A new instance is disabled, so IsAMatch returns False until a caller
''' sets Enabled. With its defaults it matches every email and saves the email with its attachments
''' as one PDF. All settings live in the private fields below, and every method reads them directly
''' rather than through the properties.
''' </summary>
Public Class CRule

    ''' <summary>
    ''' Written out by AsXML. It starts at 0, and CopyRuleTo does not carry it over, so a copied
    ''' rule keeps the id it already had and needs its own value set by the caller.
    ''' </summary>
    Private m_ruleId As Integer
    Private m_enabled As Boolean
    ''' <summary>
    ''' Only stored and serialized here. No method in this class consults it, and CopyRuleTo does
    ''' not copy it to the target rule.
    ''' </summary>
    Private m_ruleLocked As Boolean
    Private m_tag As String
    ''' <summary>
    ''' The constructor sets both creation and modification times to Now, and CopyRuleTo sets them
    ''' to Now again on the target. A copy therefore never inherits the source rule's dates.
    ''' </summary>
    Private m_dateCreated As Date
    Private m_dateModified As Date
    ''' <summary>
    ''' The constructor does not assign this field, so it holds the default Date value until a
    ''' caller sets it. AsXML still writes it out with ToString, and CopyRuleTo does not copy it.
    ''' </summary>
    Private m_dateLastUsed As Date
    ''' <summary>
    ''' The folders the rule watches. IsAMonitoredFolder scans this list by zero-based index,
    ''' MonitoredFolderListAsText and AsXML render it, and CopyRuleTo appends copies of its entries
    ''' to the target rule's list.
    ''' </summary>
    Private m_monitoredFoldersList As COutlookFolders

    ''' <summary>
    ''' When True, IsAMatch and ConditionsAsText ignore the four flags below and their values. Every
    ''' email passed to an enabled rule then matches, and the summary reads 'All emails'.
    ''' </summary>
    Private m_conditionTypeAllWanted As Boolean
    ''' <summary>
    ''' The four condition flags are combined with AND in IsAMatch. If none of them is set while the
    ''' all-flag is False, no test runs and every email still matches, because IsAMatch starts from
    ''' True.
    ''' </summary>
    Private m_conditionTypeSubjectWanted As Boolean
    Private m_conditionTypeBodyWanted As Boolean
    Private m_conditionTypeSenderWanted As Boolean
    Private m_conditionTypeToWanted As Boolean

    ''' <summary>
    ''' Patterns passed to CYSUtil.YSUtil_CompareFilter together with the matching email field. Each
    ''' pattern is consulted only when its own flag is on, so a stale value under a cleared flag has
    ''' no effect.
    ''' </summary>
    Private m_conditionSubjectValue As String
    Private m_conditionBodyValue As String
    Private m_conditionSenderValue As String

    ''' <summary>
    ''' The timed-rule settings are kept as plain text. In this class they are only stored, copied
    ''' and serialized, and IsAMatch does not look at them.
    ''' </summary>
    Private m_EnabledTimedRuleWanted As Boolean
    Private m_ConditionSeriesInfo As String
    Private m_TimedRuleNextOccurrence As String
    ''' <summary>
    ''' Pattern that IsAMatch checks against each recipient's display name and then its SMTP
    ''' address.
    ''' </summary>
    Private m_conditionToValue As String

    ''' <summary>
    ''' Both save folders default to the user's Documents folder with a trailing separator, so a
    ''' file name can be appended to them directly.
    ''' </summary>
    Private m_PDFFileOptionsSaveFolder As String
    Private m_PDFFileOptionsSaveAttachmentsFolder As String
    ''' <summary>
    ''' SaveAllAsOne, SaveEmail, SaveAttachments and MonolithicFile together choose the email and
    ''' attachment phrase in ActionsAsText. There, SaveAllAsOne or MonolithicFile alone counts as
    ''' saving both the email and its attachments.
    ''' </summary>
    Private m_PDFFileOptionsSaveAllAsOneWanted As Boolean
    Private m_PDFFileOptionsMonolithicFileWanted As Boolean
    Private m_PDFFileOptionsMonolithicFileName As String
    Private m_PDFFileOptionsSaveEmailWanted As Boolean
    Private m_PDFFileOptionsSaveAttachmentsWanted As Boolean
    Private m_PDFFileOptionsIncludeEmailWithAttachments As Boolean
    ''' <summary>
    ''' Free text with no fixed set of values in this class. The constructor sets it to 'before'.
    ''' </summary>
    Private m_PDFFileOptionsIncludeEmailPosition As String
    Private m_PDFFileOptionsPortfolioWanted As Boolean

    Private m_PDFFileOptionsRenameWanted As Boolean
    ''' <summary>
    ''' Date and time patterns and the keyword template used for renaming. The defaults 'yyyy-MM-dd'
    ''' and 'HH:mm' are .NET custom format strings: four-digit year, two-digit month and day, and
    ''' 24-hour time.
    ''' </summary>
    Private m_PDFFileOptionsRenameDateFormat As String
    Private m_PDFFileOptionsRenameTimeFormat As String
    Private m_PDFFileOptionsRenameKeywords As String
    Private m_PDFFileOptionsRenameTruncateFields As Boolean
    ''' <summary>
    ''' Both truncation lengths are stored as strings, default "100". Any code that uses them as
    ''' numbers must convert them and cope with text that is not numeric.
    ''' </summary>
    Private m_PDFFileOptionsRenameTruncateFieldsCount As String
    Private m_PDFFileOptionsFolderTruncateFields As Boolean
    Private m_PDFFileOptionsFolderTruncateFieldsCount As String
    Private m_PDFFileOptionsAttachmentsRenameKeywords As String
    Private m_PDFFileOptionsRenameOverwriteWanted As Boolean
    Private m_PDFFileOptionsFolderWanted As Boolean
    Private m_PDFFileOptionsFolderDateFormat As String
    Private m_PDFFileOptionsFolderTimeFormat As String
    Private m_PDFFileOptionsFolderKeywords As String
    Private m_PDFFileOptionsFolderPromptForText As String
    ''' <summary>
    ''' Stored as a string, so the leading zeros of the default '00000001' survive storing, copying
    ''' and XML output.
    ''' </summary>
    Private m_PDFFileOptionsBates As String
    Private m_PDFFileOptionsIncrementBatesAttachments As Boolean
    Private m_PDFFileOptionsNativeAttachmentsAlwaysWanted As Boolean
    ''' <summary>
    ''' The PDF and TIF output flags are independent. ActionsAsText names both when both are set and
    ''' names neither when both are clear.
    ''' </summary>
    Private m_PDFFileOptionsSaveAsPDFFormatWanted As Boolean
    Private m_PDFFileOptionsSaveAsTIFFormatWanted As Boolean
    Private m_PDFFileOptionsPromptBeforeFolderSaveWanted As Boolean
    Private m_PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted As Boolean
    Private m_PDFFileOptionsPromptBeforeFolderSavePortfolioWanted As Boolean

    Private m_emailSettingsIncludeHeaderWanted As Boolean
    Private m_emailSettingsHeaderStyle As String
    Private m_emailSettingsPageNumbersWanted As Boolean
    Private m_emailSettingsPageNumberPosition As String
    Private m_emailSettingsPageNumbersAlignment As String
    Private m_emailSettingsIncludeAccountNameWanted As String
    ''' <summary>
    ''' Paper size uses Word's WdPaperSize enumeration, and AsXML writes it as its numeric value.
    ''' </summary>
    Private m_emailSettingsPaperSizeLetter As WdPaperSize
    ''' <summary>
    ''' Compression level and PDF version default to the text 'Default'.
    ''' </summary>
    Private m_emailSettingsCompressionLevel As String
    Private m_emailSettingsPDFVersion As String

    Private m_portfolioSettingsPDFPortfolioFileName As String
    Private m_portfolioSettingsPDFPortfolioLayout As String
    Private m_portfolioSettingsPassword As String

    Private m_actionsMoveToFolderWanted As Boolean
    Private m_actionsMoveToFolderName As String
    ''' <summary>
    ''' The entry ID and store ID identify the destination folder. The name is what ActionsAsText
    ''' prints and is not used to locate the folder here.
    ''' </summary>
    Private m_actionsMoveToFolderEntryId As String
    Private m_actionsMoveToFolderStoreId As String
    Private m_actionsExecuteProgramWanted As Boolean
    Private m_actionsExecuteCustomWanted As Boolean
    Private m_actionsExecuteCustom As String
    Private m_actionsExecuteBuiltInCommand As String
    Private m_actionsExecuteBuiltInFolder As String
    Private m_actionsCategorySuccessfulWanted As Boolean
    Private m_actionsCategoriesSuccessful As String
    Private m_actionsCategoryFailureWanted As Boolean
    Private m_actionsCategoriesFailure As String
    ''' <summary>
    ''' An integer code that ActionsAsText compares with m_optPostProcessing_read,
    ''' m_optPostProcessing_unread and m_optPostProcessing_delete. Any other value adds no
    ''' post-processing phrase.
    ''' </summary>
    Private m_actionsPostProcessEmail As Integer
    Private m_actionsPrintWanted As Boolean
    Private m_actionsAutoPrintProRule As String
    ''' <summary>
    ''' The three footer positions default to '-None-'. The font size is kept as text with the
    ''' default '10', and bold and italic are separate flags.
    ''' </summary>
    Private m_actionsWatermarkFooterWanted As Boolean
    Private m_actionsWatermarkFooterLeft As String
    Private m_actionsWatermarkFooterCenter As String
    Private m_actionsWatermarkFooterRight As String
    Private m_actionsWatermarkFooterFont As String
    Private m_actionsWatermarkFooterFontSize As String
    Private m_actionsWatermarkFooterCustomText1 As String
    Private m_actionsWatermarkFooterCustomText2 As String
    Private m_actionsWatermarkFooterFontBold As Boolean
    Private m_actionsWatermarkFooterFontItalic As Boolean

    ''' <summary>
    ''' Settings for custom actions. In this class they are only stored, copied into other rules and
    ''' written to XML.
    ''' </summary>
    Private m_CustomActionsWanted As Boolean
    Private m_CustomActionsDebuggingWanted As Boolean
    Private m_CustomActionsURL As String
    Private m_CustomActionsInsertClaimURL As String
    Private m_CustomActionsSystemID As String
    Private m_CustomActionsUserID As String
    Private m_CustomActionsPassword As String
    Private m_CustomActionsErrorEmailAddress As String

    ''' <summary>
    ''' Where emails that the rule could not process are moved. As with the move-to folder, the
    ''' folder is held as a name, an entry ID and a store ID.
    ''' </summary>
    Private m_exceptionsMoveWanted As Boolean
    Private m_exceptionsMoveToFolderName As String
    Private m_exceptionsMoveToFolderEntryId As String
    Private m_exceptionsMoveToFolderStoreId As String
    Private m_exceptionsIncludeFailedAttachmentsWanted As Boolean
    ''' <summary>
    ''' Returned by IsDirty. The constructor sets it to False.
    ''' </summary>
    Private m_isDirty As Boolean

    ''' <summary>
    ''' Gives every field a value, so a new rule can be displayed, serialized, copied or matched
    ''' straight away. The defaults describe a disabled rule that matches all emails and saves each
    ''' email with its attachments as one PDF, named from the received date and subject. It also
    ''' adds the read post-processing step and turns on the email header.
    ''' </summary>
    Public Sub New()
        m_ruleId = 0
        m_enabled = False
        m_ruleLocked = False
        m_tag = ""
        ' Now is read twice, so the two timestamps can differ by a tiny amount.
        m_dateCreated = Now
        m_dateModified = Now
        ' A fresh, empty list. Until folders are added, IsAMonitoredFolder returns False for every
        ' folder that is not Nothing.
        m_monitoredFoldersList = New COutlookFolders

        m_conditionTypeAllWanted = True
        m_conditionTypeSubjectWanted = False
        m_conditionTypeBodyWanted = False
        m_conditionTypeSenderWanted = False
        m_conditionTypeToWanted = False
        m_conditionSubjectValue = ""
        m_conditionBodyValue = ""
        m_conditionSenderValue = ""
        m_conditionToValue = ""
        m_EnabledTimedRuleWanted = False
        m_ConditionSeriesInfo = ""
        m_TimedRuleNextOccurrence = ""

        ' GetFolderPath returns the Documents path without a trailing separator, so one is
        ' appended here to make it usable as a folder prefix.
        m_PDFFileOptionsSaveFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & IO.Path.DirectorySeparatorChar
        m_PDFFileOptionsSaveAttachmentsFolder = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & IO.Path.DirectorySeparatorChar
        m_PDFFileOptionsSaveAllAsOneWanted = True
        m_PDFFileOptionsMonolithicFileWanted = False
        ' The archive file and, further down, the portfolio file are placed in Documents by
        ' joining the path with a literal backslash instead of DirectorySeparatorChar.
        m_PDFFileOptionsMonolithicFileName = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\Archive.pdf"
        m_PDFFileOptionsSaveEmailWanted = False
        m_PDFFileOptionsSaveAttachmentsWanted = False
        m_PDFFileOptionsIncludeEmailWithAttachments = False
        m_PDFFileOptionsIncludeEmailPosition = "before"
        m_PDFFileOptionsPortfolioWanted = False
        m_PDFFileOptionsRenameWanted = True
        m_PDFFileOptionsRenameDateFormat = "yyyy-MM-dd"
        m_PDFFileOptionsRenameTimeFormat = "HH:mm"
        ' Default file name template. It combines the received date and time with the subject,
        ' separated by ' - '.
        m_PDFFileOptionsRenameKeywords = "<received date;yyyy-MM-dd HH:mm> - <subject>"
        m_PDFFileOptionsRenameTruncateFields = False
        m_PDFFileOptionsRenameTruncateFieldsCount = "100"
        m_PDFFileOptionsFolderTruncateFields = False
        m_PDFFileOptionsFolderTruncateFieldsCount = "100"
        ' Text added for attachments. The default begins with ' - ' followed by the
        ' attachment-name placeholder.
        m_PDFFileOptionsAttachmentsRenameKeywords = " - <append attachment name>"
        m_PDFFileOptionsRenameOverwriteWanted = True
        m_PDFFileOptionsFolderWanted = False
        m_PDFFileOptionsFolderDateFormat = "yyyy-MM-dd"
        m_PDFFileOptionsFolderTimeFormat = "HH:mm"
        m_PDFFileOptionsFolderKeywords = "<mimic outlook folder>\"
        m_PDFFileOptionsFolderPromptForText = ""
        ' The numbering starts from this zero-padded text. Attachments do not advance it unless
        ' IncrementBatesAttachments is set.
        m_PDFFileOptionsBates = "00000001"
        m_PDFFileOptionsIncrementBatesAttachments = False
        m_PDFFileOptionsNativeAttachmentsAlwaysWanted = False
        m_PDFFileOptionsSaveAsPDFFormatWanted = True
        m_PDFFileOptionsSaveAsTIFFormatWanted = False
        m_PDFFileOptionsPromptBeforeFolderSaveWanted = False
        m_PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted = False
        m_PDFFileOptionsPromptBeforeFolderSavePortfolioWanted = False

        m_emailSettingsIncludeHeaderWanted = True
        m_emailSettingsHeaderStyle = "recipient names only (Outlook default)"
        m_emailSettingsPageNumbersWanted = False
        m_emailSettingsPageNumberPosition = ""
        m_emailSettingsPageNumbersAlignment = ""
        m_emailSettingsIncludeAccountNameWanted = False
        ' Letter paper by default.
        m_emailSettingsPaperSizeLetter = WdPaperSize.wdPaperLetter
        m_emailSettingsCompressionLevel = "Default"
        m_emailSettingsPDFVersion = "Default"

        m_portfolioSettingsPDFPortfolioFileName = Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments) & "\PDFPortfolio.pdf"
        m_portfolioSettingsPDFPortfolioLayout = "Tile"
        m_portfolioSettingsPassword = ""

        m_actionsMoveToFolderWanted = False
        m_actionsMoveToFolderName = ""
        m_actionsMoveToFolderEntryId = ""
        m_actionsMoveToFolderStoreId = ""
        m_actionsExecuteProgramWanted = False
        m_actionsExecuteCustomWanted = False
        m_actionsExecuteCustom = ""
        ' ActionsAsText prints this built-in command when program execution is on and the custom
        ' command is off, so a rule with only the execute flag set reads "and execute 'Copy'".
        m_actionsExecuteBuiltInCommand = "Copy"
        m_actionsExecuteBuiltInFolder = ""
        m_actionsCategorySuccessfulWanted = False
        m_actionsCategoriesSuccessful = ""
        m_actionsCategoryFailureWanted = False
        m_actionsCategoriesFailure = ""
        ' Because the default is the read code, ActionsAsText for a new rule ends with ' and mark
        ' the email as read'.
        m_actionsPostProcessEmail = m_optPostProcessing_read
        m_actionsPrintWanted = False
        m_actionsAutoPrintProRule = ""
        m_actionsWatermarkFooterWanted = False
        m_actionsWatermarkFooterLeft = "-None-"
        m_actionsWatermarkFooterCenter = "-None-"
        m_actionsWatermarkFooterRight = "-None-"
        m_actionsWatermarkFooterFont = "Microsoft Sans Serif"
        m_actionsWatermarkFooterFontSize = "10"
        m_actionsWatermarkFooterCustomText1 = ""
        m_actionsWatermarkFooterCustomText2 = ""
        m_actionsWatermarkFooterFontBold = False
        m_actionsWatermarkFooterFontItalic = False

        m_CustomActionsWanted = False
        m_CustomActionsDebuggingWanted = False
        m_CustomActionsURL = ""
        m_CustomActionsInsertClaimURL = ""
        m_CustomActionsSystemID = ""
        m_CustomActionsUserID = ""
        m_CustomActionsPassword = ""
        m_CustomActionsErrorEmailAddress = ""

        m_exceptionsMoveWanted = False
        m_exceptionsMoveToFolderName = ""
        m_exceptionsMoveToFolderEntryId = ""
        m_exceptionsMoveToFolderStoreId = ""
        ' Failed attachments are included with exceptions by default. This is the only exception
        ' setting that starts as True.
        m_exceptionsIncludeFailedAttachmentsWanted = True

        m_isDirty = False

    End Sub

    ''' <summary>
    ''' Like every property in this class, it passes the value straight to or from its field. There
    ''' is no validation, no change tracking and no effect on m_isDirty, so any text or flag a
    ''' caller sets is stored, copied and serialized exactly as given.
    ''' </summary>
    Public Property RuleId() As Integer
        Get
            RuleId = m_ruleId
        End Get

        Set(ByVal Value As Integer)
            m_ruleId = Value
        End Set
    End Property

    ''' <summary>
    ''' IsAMatch checks this before any condition and returns False while it is off. CopyRuleTo
    ''' copies it, so a copy of an active rule is active at once.
    ''' </summary>
    Public Property Enabled() As Boolean
        Get
            Enabled = m_enabled
        End Get

        Set(ByVal Value As Boolean)
            m_enabled = Value
        End Set
    End Property

    Public Property RuleLocked() As Boolean
        Get
            RuleLocked = m_ruleLocked
        End Get

        Set(ByVal value As Boolean)
            m_ruleLocked = value
        End Set
    End Property

    Public Property Tag() As String
        Get
            Tag = m_tag
        End Get

        Set(ByVal Value As String)
            m_tag = Value
        End Set
    End Property

    ''' <summary>
    ''' Callers can set any date here, but CopyRuleTo overwrites the target's value with Now.
    ''' </summary>
    Public Property DateCreated() As Date
        Get
            DateCreated = m_dateCreated
        End Get

        Set(ByVal Value As Date)
            m_dateCreated = Value
        End Set
    End Property

    Public Property DateModified() As Date
        Get
            DateModified = m_dateModified
        End Get

        Set(ByVal Value As Date)
            m_dateModified = Value
        End Set
    End Property

    Public Property DateLastUsed() As Date
        Get
            DateLastUsed = m_dateLastUsed
        End Get

        Set(ByVal Value As Date)
            m_dateLastUsed = Value
        End Set
    End Property

    ''' <summary>
    ''' Setting this to True makes the rule match every enabled email, whatever the other condition
    ''' flags and values hold.
    ''' </summary>
    Public Property ConditionTypeAllWanted() As Boolean
        Get
            ConditionTypeAllWanted = m_conditionTypeAllWanted
        End Get

        Set(ByVal Value As Boolean)
            m_conditionTypeAllWanted = Value
        End Set
    End Property

    Public Property ConditionTypeSubjectWanted() As Boolean
        Get
            ConditionTypeSubjectWanted = m_conditionTypeSubjectWanted
        End Get

        Set(ByVal Value As Boolean)
            m_conditionTypeSubjectWanted = Value
        End Set
    End Property

    Public Property ConditionTypeBodyWanted() As Boolean
        Get
            ConditionTypeBodyWanted = m_conditionTypeBodyWanted
        End Get

        Set(ByVal Value As Boolean)
            m_conditionTypeBodyWanted = Value
        End Set
    End Property

    Public Property ConditionTypeSenderWanted() As Boolean
        Get
            ConditionTypeSenderWanted = m_conditionTypeSenderWanted
        End Get

        Set(ByVal Value As Boolean)
            m_conditionTypeSenderWanted = Value
        End Set
    End Property

    Public Property ConditionTypeToWanted() As Boolean
        Get
            ConditionTypeToWanted = m_conditionTypeToWanted
        End Get

        Set(ByVal Value As Boolean)
            m_conditionTypeToWanted = Value
        End Set
    End Property

    Public Property ConditionSubjectValue() As String
        Get
            ConditionSubjectValue = m_conditionSubjectValue
        End Get

        Set(ByVal Value As String)
            m_conditionSubjectValue = Value
        End Set
    End Property

    Public Property ConditionBodyValue() As String
        Get
            ConditionBodyValue = m_conditionBodyValue
        End Get

        Set(ByVal Value As String)
            m_conditionBodyValue = Value
        End Set
    End Property

    Public Property ConditionSenderValue() As String
        Get
            ConditionSenderValue = m_conditionSenderValue
        End Get

        Set(ByVal Value As String)
            m_conditionSenderValue = Value
        End Set
    End Property

    Public Property EnabledTimedRuleWanted() As Boolean
        Get
            EnabledTimedRuleWanted = m_EnabledTimedRuleWanted
        End Get

        Set(ByVal value As Boolean)
            m_EnabledTimedRuleWanted = value
        End Set
    End Property

    Public Property ConditionSeriesInfo() As String
        Get
            ConditionSeriesInfo = m_ConditionSeriesInfo
        End Get

        Set(ByVal Value As String)
            m_ConditionSeriesInfo = Value
        End Set
    End Property

    Public Property TimedRuleNextOccurrence() As String
        Get
            TimedRuleNextOccurrence = m_TimedRuleNextOccurrence
        End Get

        Set(ByVal value As String)
            m_TimedRuleNextOccurrence = value
        End Set
    End Property

    Public Property ConditionToValue() As String
        Get
            ConditionToValue = m_conditionToValue
        End Get

        Set(ByVal Value As String)
            m_conditionToValue = Value
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored list object itself. CopyRuleTo adds the copied folders to a
    ''' rule through this getter, so changes made through the returned object show up in that rule's
    ''' list. The setter replaces the whole list.
    ''' </summary>
    Public Property MonitoredFolderList() As COutlookFolders
        Get
            MonitoredFolderList = m_monitoredFoldersList
        End Get

        Set(ByVal Value As COutlookFolders)
            m_monitoredFoldersList = Value
        End Set
    End Property

    Public Property PDFFileOptionsSaveFolder() As String
        Get
            PDFFileOptionsSaveFolder = m_PDFFileOptionsSaveFolder
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsSaveFolder = Value
        End Set
    End Property

    Public Property PDFFileOptionsSaveAttachmentsFolder() As String
        Get
            PDFFileOptionsSaveAttachmentsFolder = m_PDFFileOptionsSaveAttachmentsFolder
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsSaveAttachmentsFolder = Value
        End Set
    End Property

    Public Property PDFFileOptionsSaveAllAsOneWanted() As Boolean
        Get
            PDFFileOptionsSaveAllAsOneWanted = m_PDFFileOptionsSaveAllAsOneWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsSaveAllAsOneWanted = Value
        End Set
    End Property

    Public Property PDFFileOptionsMonolithicFileWanted() As Boolean
        Get
            PDFFileOptionsMonolithicFileWanted = m_PDFFileOptionsMonolithicFileWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsMonolithicFileWanted = Value
        End Set
    End Property

    Public Property PDFFileOptionsMonolithicFileName() As String
        Get
            PDFFileOptionsMonolithicFileName = m_PDFFileOptionsMonolithicFileName
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsMonolithicFileName = Value
        End Set
    End Property

    Public Property PDFFileOptionsSaveEmailWanted() As Boolean
        Get
            PDFFileOptionsSaveEmailWanted = m_PDFFileOptionsSaveEmailWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsSaveEmailWanted = Value
        End Set
    End Property

    Public Property PDFFileOptionsSaveAttachmentsWanted() As Boolean
        Get
            PDFFileOptionsSaveAttachmentsWanted = m_PDFFileOptionsSaveAttachmentsWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsSaveAttachmentsWanted = Value
        End Set
    End Property

    Public Property PDFFileOptionsIncludeEmailWithAttachments() As Boolean
        Get
            PDFFileOptionsIncludeEmailWithAttachments = m_PDFFileOptionsIncludeEmailWithAttachments
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsIncludeEmailWithAttachments = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepts any string. The constructor sets it to 'before'.
    ''' </summary>
    Public Property PDFFileOptionsIncludeEmailPosition() As String
        Get
            PDFFileOptionsIncludeEmailPosition = m_PDFFileOptionsIncludeEmailPosition
        End Get
        Set(ByVal Value As String)
            m_PDFFileOptionsIncludeEmailPosition = Value
        End Set
    End Property

    Public Property PDFFileOptionsPortfolioWanted() As Boolean
        Get
            PDFFileOptionsPortfolioWanted = m_PDFFileOptionsPortfolioWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsPortfolioWanted = Value
        End Set
    End Property

    Public Property PDFFileOptionsRenameWanted() As Boolean
        Get
            PDFFileOptionsRenameWanted = m_PDFFileOptionsRenameWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsRenameWanted = Value
        End Set
    End Property

    Public Property PDFFileOptionsRenameKeywords() As String
        Get
            PDFFileOptionsRenameKeywords = m_PDFFileOptionsRenameKeywords
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsRenameKeywords = Value
        End Set
    End Property

    Public Property PDFFileOptionsRenameTruncateFields() As Boolean
        Get
            PDFFileOptionsRenameTruncateFields = m_PDFFileOptionsRenameTruncateFields
        End Get

        Set(ByVal value As Boolean)
            m_PDFFileOptionsRenameTruncateFields = value
        End Set
    End Property

    ''' <summary>
    ''' Stored as text. Nothing here checks that the value is a number.
    ''' </summary>
    Public Property PDFFileOptionsRenameTruncateFieldsCount() As String
        Get
            PDFFileOptionsRenameTruncateFieldsCount = m_PDFFileOptionsRenameTruncateFieldsCount
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsRenameTruncateFieldsCount = Value
        End Set
    End Property

    Public Property PDFFileOptionsFolderTruncateFields() As Boolean
        Get
            PDFFileOptionsFolderTruncateFields = m_PDFFileOptionsFolderTruncateFields
        End Get

        Set(ByVal value As Boolean)
            m_PDFFileOptionsFolderTruncateFields = value
        End Set
    End Property

    Public Property PDFFileOptionsFolderTruncateFieldsCount() As String
        Get
            PDFFileOptionsFolderTruncateFieldsCount = m_PDFFileOptionsFolderTruncateFieldsCount
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsFolderTruncateFieldsCount = Value
        End Set
    End Property

    Public Property PDFFileOptionsRenameOverwriteWanted() As Boolean
        Get
            PDFFileOptionsRenameOverwriteWanted = m_PDFFileOptionsRenameOverwriteWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsRenameOverwriteWanted = Value
        End Set
    End Property

    Public Property PDFFileOptionsRenameDateFormat() As String
        Get
            PDFFileOptionsRenameDateFormat = m_PDFFileOptionsRenameDateFormat
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsRenameDateFormat = Value
        End Set
    End Property

    Public Property PDFFileOptionsRenameTimeFormat() As String
        Get
            PDFFileOptionsRenameTimeFormat = m_PDFFileOptionsRenameTimeFormat
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsRenameTimeFormat = Value
        End Set
    End Property

    Public Property PDFFileOptionsFolderWanted() As Boolean
        Get
            PDFFileOptionsFolderWanted = m_PDFFileOptionsFolderWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsFolderWanted = Value
        End Set
    End Property

    Public Property PDFFileOptionsFolderKeywords() As String
        Get
            PDFFileOptionsFolderKeywords = m_PDFFileOptionsFolderKeywords
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsFolderKeywords = Value
        End Set
    End Property

    Public Property PDFFileOptionsFolderPromptForText() As String
        Get
            PDFFileOptionsFolderPromptForText = m_PDFFileOptionsFolderPromptForText
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsFolderPromptForText = Value
        End Set
    End Property

    Public Property PDFFileOptionsIncrementBatesAttachments() As Boolean
        Get
            PDFFileOptionsIncrementBatesAttachments = m_PDFFileOptionsIncrementBatesAttachments
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsIncrementBatesAttachments = Value
        End Set
    End Property

    ''' <summary>
    ''' Kept as text, so zero padding such as '00000001' is preserved exactly as set.
    ''' </summary>
    Public Property PDFFileOptionsBates() As String
        Get
            PDFFileOptionsBates = m_PDFFileOptionsBates
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsBates = Value
        End Set
    End Property

    Public Property PDFFileOptionsAttachmentsRenameKeywords() As String
        Get
            PDFFileOptionsAttachmentsRenameKeywords = m_PDFFileOptionsAttachmentsRenameKeywords
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsAttachmentsRenameKeywords = Value
        End Set
    End Property

    Public Property PDFFileOptionsFolderDateFormat() As String
        Get
            PDFFileOptionsFolderDateFormat = m_PDFFileOptionsFolderDateFormat
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsFolderDateFormat = Value
        End Set
    End Property

    Public Property PDFFileOptionsFolderTimeFormat() As String
        Get
            PDFFileOptionsFolderTimeFormat = m_PDFFileOptionsFolderTimeFormat
        End Get

        Set(ByVal Value As String)
            m_PDFFileOptionsFolderTimeFormat = Value
        End Set
    End Property

    Public Property PDFFileOptionsNativeAttachmentsAlwaysWanted() As Boolean
        Get
            PDFFileOptionsNativeAttachmentsAlwaysWanted = m_PDFFileOptionsNativeAttachmentsAlwaysWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsNativeAttachmentsAlwaysWanted = Value
        End Set
    End Property

    Public Property PDFFileOptionsSaveAsPDFFormatWanted() As Boolean
        Get
            PDFFileOptionsSaveAsPDFFormatWanted = m_PDFFileOptionsSaveAsPDFFormatWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsSaveAsPDFFormatWanted = Value
        End Set
    End Property

    Public Property PDFFileOptionsPromptBeforeFolderSaveWanted() As Boolean
        Get
            PDFFileOptionsPromptBeforeFolderSaveWanted = m_PDFFileOptionsPromptBeforeFolderSaveWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsPromptBeforeFolderSaveWanted = Value
        End Set
    End Property

    Public Property PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted() As Boolean
        Get
            PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted = m_PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted
        End Get

        Set(ByVal value As Boolean)
            m_PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted = value
        End Set
    End Property

    Public Property PDFFileOptionsPromptBeforeFolderSavePortfolioWanted() As Boolean
        Get
            PDFFileOptionsPromptBeforeFolderSavePortfolioWanted = m_PDFFileOptionsPromptBeforeFolderSavePortfolioWanted
        End Get

        Set(ByVal value As Boolean)
            m_PDFFileOptionsPromptBeforeFolderSavePortfolioWanted = value
        End Set
    End Property

    Public Property PDFFileOptionsSaveAsTIFFormatWanted() As Boolean
        Get
            PDFFileOptionsSaveAsTIFFormatWanted = m_PDFFileOptionsSaveAsTIFFormatWanted
        End Get

        Set(ByVal Value As Boolean)
            m_PDFFileOptionsSaveAsTIFFormatWanted = Value
        End Set
    End Property

    Public Property EmailSettingsIncludeHeaderWanted() As Boolean
        Get
            EmailSettingsIncludeHeaderWanted = m_emailSettingsIncludeHeaderWanted
        End Get

        Set(ByVal Value As Boolean)
            m_emailSettingsIncludeHeaderWanted = Value
        End Set
    End Property

    Public Property EmailSettingsHeaderStyle() As String
        Get
            EmailSettingsHeaderStyle = m_emailSettingsHeaderStyle
        End Get

        Set(ByVal Value As String)
            m_emailSettingsHeaderStyle = Value
        End Set
    End Property

    Public Property EmailSettingsPageNumbersWanted() As Boolean
        Get
            EmailSettingsPageNumbersWanted = m_emailSettingsPageNumbersWanted
        End Get

        Set(ByVal Value As Boolean)
            m_emailSettingsPageNumbersWanted = Value
        End Set
    End Property

    Public Property EmailSettingsPageNumberPosition() As String
        Get
            EmailSettingsPageNumberPosition = m_emailSettingsPageNumberPosition
        End Get

        Set(ByVal Value As String)
            m_emailSettingsPageNumberPosition = Value
        End Set
    End Property

    Public Property EmailSettingsPageNumbersAlignment() As String
        Get
            EmailSettingsPageNumbersAlignment = m_emailSettingsPageNumbersAlignment
        End Get

        Set(ByVal Value As String)
            m_emailSettingsPageNumbersAlignment = Value
        End Set
    End Property

    Public Property EmailSettingsIncludeAccountNameWanted() As Boolean
        Get
            EmailSettingsIncludeAccountNameWanted = m_emailSettingsIncludeAccountNameWanted
        End Get

        Set(ByVal Value As Boolean)
            m_emailSettingsIncludeAccountNameWanted = Value
        End Set
    End Property

    Public Property EmailSettingsPaperSizeLetter() As WdPaperSize
        Get
            EmailSettingsPaperSizeLetter = m_emailSettingsPaperSizeLetter
        End Get

        Set(ByVal Value As WdPaperSize)
            m_emailSettingsPaperSizeLetter = Value
        End Set
    End Property

    Public Property EmailSettingsCompressionLevel() As String
        Get
            EmailSettingsCompressionLevel = m_emailSettingsCompressionLevel
        End Get

        Set(ByVal value As String)
            m_emailSettingsCompressionLevel = value
        End Set
    End Property

    Public Property EmailSettingsPDFVersion() As String
        Get
            EmailSettingsPDFVersion = m_emailSettingsPDFVersion
        End Get

        Set(ByVal value As String)
            m_emailSettingsPDFVersion = value
        End Set
    End Property

    Public Property PortfolioSettingsPDFPortfolioFileName() As String
        Get
            PortfolioSettingsPDFPortfolioFileName = m_portfolioSettingsPDFPortfolioFileName
        End Get

        Set(ByVal Value As String)
            m_portfolioSettingsPDFPortfolioFileName = Value
        End Set
    End Property

    Public Property PortfolioSettingsPDFPortfolioLayout() As String
        Get
            PortfolioSettingsPDFPortfolioLayout = m_portfolioSettingsPDFPortfolioLayout
        End Get

        Set(ByVal Value As String)
            m_portfolioSettingsPDFPortfolioLayout = Value
        End Set
    End Property

    Public Property PortfolioSettingsPassword() As String
        Get
            PortfolioSettingsPassword = m_portfolioSettingsPassword
        End Get

        Set(ByVal value As String)
            m_portfolioSettingsPassword = value
        End Set
    End Property

    Public Property ActionsMoveToFolderWanted() As Boolean
        Get
            ActionsMoveToFolderWanted = m_actionsMoveToFolderWanted
        End Get

        Set(ByVal Value As Boolean)
            m_actionsMoveToFolderWanted = Value
        End Set
    End Property

    Public Property ActionsMoveToFolderName() As String
        Get
            ActionsMoveToFolderName = m_actionsMoveToFolderName
        End Get

        Set(ByVal Value As String)
            m_actionsMoveToFolderName = Value
        End Set
    End Property

    Public Property ActionsMoveToFolderEntryId As String
        Get
            ActionsMoveToFolderEntryId = m_actionsMoveToFolderEntryId
        End Get

        Set(ByVal value As String)
            m_actionsMoveToFolderEntryId = value
        End Set
    End Property

    Public Property ActionsMoveToFolderStoreId() As String
        Get
            ActionsMoveToFolderStoreId = m_actionsMoveToFolderStoreId
        End Get

        Set(ByVal Value As String)
            m_actionsMoveToFolderStoreId = Value
        End Set
    End Property

    Public Property ActionsExecuteProgramWanted() As Boolean
        Get
            ActionsExecuteProgramWanted = m_actionsExecuteProgramWanted
        End Get

        Set(ByVal Value As Boolean)
            m_actionsExecuteProgramWanted = Value
        End Set
    End Property

    Public Property ActionsExecuteCustomWanted() As Boolean
        Get
            ActionsExecuteCustomWanted = m_actionsExecuteCustomWanted
        End Get

        Set(ByVal Value As Boolean)
            m_actionsExecuteCustomWanted = Value
        End Set
    End Property

    Public Property ActionsExecuteCustom() As String
        Get
            ActionsExecuteCustom = m_actionsExecuteCustom
        End Get

        Set(ByVal Value As String)
            m_actionsExecuteCustom = Value
        End Set
    End Property

    Public Property ActionsExecuteBuiltInCommand() As String
        Get
            ActionsExecuteBuiltInCommand = m_actionsExecuteBuiltInCommand
        End Get

        Set(ByVal Value As String)
            m_actionsExecuteBuiltInCommand = Value
        End Set
    End Property

    Public Property ActionsExecuteBuiltInFolder() As String
        Get
            ActionsExecuteBuiltInFolder = m_actionsExecuteBuiltInFolder
        End Get

        Set(ByVal Value As String)
            m_actionsExecuteBuiltInFolder = Value
        End Set
    End Property

    Public Property ActionsCategorySuccessfulWanted() As Boolean
        Get
            ActionsCategorySuccessfulWanted = m_actionsCategorySuccessfulWanted
        End Get

        Set(ByVal Value As Boolean)
            m_actionsCategorySuccessfulWanted = Value
        End Set
    End Property

    Public Property ActionsCategoriesSuccessful() As String
        Get
            ActionsCategoriesSuccessful = m_actionsCategoriesSuccessful
        End Get

        Set(ByVal Value As String)
            m_actionsCategoriesSuccessful = Value
        End Set
    End Property

    Public Property ActionsCategoryFailureWanted() As Boolean
        Get
            ActionsCategoryFailureWanted = m_actionsCategoryFailureWanted
        End Get

        Set(ByVal Value As Boolean)
            m_actionsCategoryFailureWanted = Value
        End Set
    End Property

    Public Property ActionsCategoriesFailure() As String
        Get
            ActionsCategoriesFailure = m_actionsCategoriesFailure
        End Get

        Set(ByVal Value As String)
            m_actionsCategoriesFailure = Value
        End Set
    End Property

    ''' <summary>
    ''' The value should be one of the m_optPostProcessing codes for ActionsAsText to describe it.
    ''' Other integers are stored and serialized but add no phrase to the summary.
    ''' </summary>
    Public Property ActionsPostProcessEmail() As Integer
        Get
            ActionsPostProcessEmail = m_actionsPostProcessEmail
        End Get
        Set(ByVal value As Integer)
            m_actionsPostProcessEmail = value
        End Set
    End Property

    Public Property ActionsPrintWanted() As Boolean
        Get
            ActionsPrintWanted = m_actionsPrintWanted
        End Get

        Set(ByVal Value As Boolean)
            m_actionsPrintWanted = Value
        End Set
    End Property

    Public Property ActionsAutoPrintProRule() As String
        Get
            ActionsAutoPrintProRule = m_actionsAutoPrintProRule
        End Get

        Set(ByVal Value As String)
            m_actionsAutoPrintProRule = Value
        End Set
    End Property

    Public Property ActionsWatermarkFooterWanted() As Boolean
        Get
            ActionsWatermarkFooterWanted = m_actionsWatermarkFooterWanted
        End Get

        Set(ByVal Value As Boolean)
            m_actionsWatermarkFooterWanted = Value
        End Set
    End Property

    Public Property ActionsWatermarkFooterLeft() As String
        Get
            ActionsWatermarkFooterLeft = m_actionsWatermarkFooterLeft
        End Get

        Set(ByVal Value As String)
            m_actionsWatermarkFooterLeft = Value
        End Set
    End Property

    Public Property ActionsWatermarkFooterCenter() As String
        Get
            ActionsWatermarkFooterCenter = m_actionsWatermarkFooterCenter
        End Get

        Set(ByVal Value As String)
            m_actionsWatermarkFooterCenter = Value
        End Set
    End Property

    Public Property ActionsWatermarkFooterRight() As String
        Get
            ActionsWatermarkFooterRight = m_actionsWatermarkFooterRight
        End Get

        Set(ByVal Value As String)
            m_actionsWatermarkFooterRight = Value
        End Set
    End Property

    Public Property ActionsWatermarkFooterFont() As String
        Get
            ActionsWatermarkFooterFont = m_actionsWatermarkFooterFont
        End Get

        Set(ByVal Value As String)
            m_actionsWatermarkFooterFont = Value
        End Set
    End Property

    Public Property ActionsWatermarkFooterFontSize() As String
        Get
            ActionsWatermarkFooterFontSize = m_actionsWatermarkFooterFontSize
        End Get

        Set(ByVal Value As String)
            m_actionsWatermarkFooterFontSize = Value
        End Set
    End Property

    Public Property ActionsWatermarkFooterCustomText1() As String
        Get
            ActionsWatermarkFooterCustomText1 = m_actionsWatermarkFooterCustomText1
        End Get

        Set(ByVal value As String)
            m_actionsWatermarkFooterCustomText1 = value
        End Set
    End Property

    Public Property ActionsWatermarkFooterCustomText2() As String
        Get
            ActionsWatermarkFooterCustomText2 = m_actionsWatermarkFooterCustomText2
        End Get

        Set(ByVal value As String)
            m_actionsWatermarkFooterCustomText2 = value
        End Set
    End Property

    Public Property ActionsWatermarkFooterFontBold() As Boolean
        Get
            ActionsWatermarkFooterFontBold = m_actionsWatermarkFooterFontBold
        End Get

        Set(ByVal value As Boolean)
            m_actionsWatermarkFooterFontBold = value
        End Set
    End Property

    Public Property ActionsWatermarkFooterFontItalic() As Boolean
        Get
            ActionsWatermarkFooterFontItalic = m_actionsWatermarkFooterFontItalic
        End Get

        Set(ByVal value As Boolean)
            m_actionsWatermarkFooterFontItalic = value
        End Set
    End Property

    Public Property ExceptionsMoveWanted() As Boolean
        Get
            ExceptionsMoveWanted = m_exceptionsMoveWanted
        End Get

        Set(ByVal Value As Boolean)
            m_exceptionsMoveWanted = Value
        End Set
    End Property

    Public Property ExceptionsMoveToFolderName() As String
        Get
            ExceptionsMoveToFolderName = m_exceptionsMoveToFolderName
        End Get

        Set(ByVal Value As String)
            m_exceptionsMoveToFolderName = Value
        End Set
    End Property

    Public Property ExceptionsMoveToFolderEntryId As String
        Get
            ExceptionsMoveToFolderEntryId = m_exceptionsMoveToFolderEntryId
        End Get

        Set(ByVal value As String)
            m_exceptionsMoveToFolderEntryId = value
        End Set
    End Property

    Public Property ExceptionsMoveToFolderStoreId() As String
        Get
            ExceptionsMoveToFolderStoreId = m_exceptionsMoveToFolderStoreId
        End Get

        Set(ByVal Value As String)
            m_exceptionsMoveToFolderStoreId = Value
        End Set
    End Property

    Public Property ExceptionsIncludeFailedAttachmentsWanted() As Boolean
        Get
            ExceptionsIncludeFailedAttachmentsWanted = m_exceptionsIncludeFailedAttachmentsWanted
        End Get

        Set(ByVal Value As Boolean)
            m_exceptionsIncludeFailedAttachmentsWanted = Value
        End Set
    End Property

    Public Property CustomActionsWanted() As Boolean
        Get
            CustomActionsWanted = m_CustomActionsWanted
        End Get

        Set(ByVal Value As Boolean)
            m_CustomActionsWanted = Value
        End Set
    End Property

    Public Property CustomActionsDebuggingWanted() As Boolean
        Get
            CustomActionsDebuggingWanted = m_CustomActionsDebuggingWanted
        End Get

        Set(ByVal Value As Boolean)
            m_CustomActionsDebuggingWanted = Value
        End Set
    End Property


    Public Property CustomActionsURL() As String
        Get
            CustomActionsURL = m_CustomActionsURL
        End Get

        Set(ByVal Value As String)
            m_CustomActionsURL = Value
        End Set
    End Property

    Public Property CustomActionsInsertClaimURL() As String
        Get
            CustomActionsInsertClaimURL = m_CustomActionsInsertClaimURL
        End Get

        Set(ByVal Value As String)
            m_CustomActionsInsertClaimURL = Value
        End Set
    End Property


    Public Property CustomActionsSystemID() As String
        Get
            CustomActionsSystemID = m_CustomActionsSystemID
        End Get

        Set(ByVal Value As String)
            m_CustomActionsSystemID = Value
        End Set
    End Property

    Public Property CustomActionsUserID() As String
        Get
            CustomActionsUserID = m_CustomActionsUserID
        End Get

        Set(ByVal Value As String)
            m_CustomActionsUserID = Value
        End Set
    End Property

    Public Property CustomActionsPassword() As String
        Get
            CustomActionsPassword = m_CustomActionsPassword
        End Get

        Set(ByVal Value As String)
            m_CustomActionsPassword = Value
        End Set
    End Property

    Public Property CustomActionsErrorEmailAddress() As String
        Get
            CustomActionsErrorEmailAddress = m_CustomActionsErrorEmailAddress
        End Get

        Set(ByVal Value As String)
            m_CustomActionsErrorEmailAddress = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the flag as it currently stands. The property setters do not change it.
    ''' </summary>
    Public Function IsDirty() As Boolean
        IsDirty = m_isDirty
    End Function

    ''' <summary>
    ''' Builds a one-line summary of the conditions. It returns 'All emails' when the all-flag is
    ''' set. Otherwise it lists the active conditions in the order subject, sender, body, To, joined
    ''' by ' AND '. For example, subject 'Invoice' and sender 'acme' give "Subject contains
    ''' 'Invoice' AND Sender name (or address) contains 'acme'". With no flag set it returns an
    ''' empty string. The values are quoted as they are, without escaping.
    ''' </summary>
    Public Function ConditionsAsText() As String
        On Error GoTo ErrorHandler

        Dim myResult As String

        Dim errorInfo As String

        myResult = ""

        ' This returns before any other flag is read, so stored subject, body, sender or To values
        ' never appear in the text while this flag is on.
        If m_conditionTypeAllWanted Then
            ConditionsAsText = "All emails"
            Exit Function
        End If

        If m_conditionTypeSubjectWanted Then
            ' The first active condition is added without a separator. Each later one checks
            ' whether myResult already has text, so ' AND ' appears only between parts and never
            ' at the start.
            myResult = "Subject contains '" & m_conditionSubjectValue & "'"
        End If

        If m_conditionTypeSenderWanted Then
            If myResult <> "" Then
                myResult = myResult & " AND "
            End If
            ' The wording mentions name or address because IsAMatch accepts the sender if either
            ' the display name or an address passes the filter.
            myResult = myResult & "Sender name (or address) contains '" & m_conditionSenderValue & "'"
        End If

        If m_conditionTypeBodyWanted Then
            If myResult <> "" Then
                myResult = myResult & " AND "
            End If
            myResult = myResult & "Body contains '" & m_conditionBodyValue & "'"
        End If

        If m_conditionTypeToWanted Then
            If myResult <> "" Then
                myResult = myResult & " AND "
            End If
            myResult = myResult & "To field contains '" & m_conditionToValue & "'"
        End If

        ConditionsAsText = myResult

        Exit Function

' On any error a message box is shown and the text built so far is returned, which may be empty or
' stop partway through.
ErrorHandler:
        errorInfo = "Error occurred.  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(errorInfo, MsgBoxResult.Ok, "SaveAsPDFPro.CRule.ConditionsAsText")

        ConditionsAsText = myResult

    End Function

    ''' <summary>
    ''' Copies every setting except RuleId, RuleLocked and DateLastUsed into givenRule, which the
    ''' caller must supply already constructed, and returns True. If an error occurs part way, a
    ''' message is shown and it returns False. givenRule then keeps every assignment made before the
    ''' failure, so it may be left half updated.
    ''' </summary>
    Public Function CopyRuleTo(ByVal givenRule As CRule) As Boolean
        On Error GoTo ErrorHandler

        ' Enabled and Tag are copied as they are, so a copy of an enabled rule can match emails
        ' immediately.
        givenRule.Enabled = m_enabled
        givenRule.Tag = m_tag
        ' The copy is stamped as newly created and modified instead of inheriting the source's
        ' dates.
        givenRule.DateCreated = Now
        givenRule.DateModified = Now

        givenRule.ConditionTypeAllWanted = m_conditionTypeAllWanted
        givenRule.ConditionTypeToWanted = m_conditionTypeToWanted
        givenRule.ConditionTypeSubjectWanted = m_conditionTypeSubjectWanted
        givenRule.ConditionTypeBodyWanted = m_conditionTypeBodyWanted
        givenRule.ConditionTypeSenderWanted = m_conditionTypeSenderWanted
        givenRule.ConditionToValue = m_conditionToValue
        givenRule.ConditionSubjectValue = m_conditionSubjectValue
        givenRule.ConditionBodyValue = m_conditionBodyValue
        givenRule.ConditionSenderValue = m_conditionSenderValue
        givenRule.EnabledTimedRuleWanted = m_EnabledTimedRuleWanted
        givenRule.ConditionSeriesInfo = m_ConditionSeriesInfo
        givenRule.TimedRuleNextOccurrence = m_TimedRuleNextOccurrence

        Dim myFolder As COutlookFolder, myFolderCopy As COutlookFolder
        Dim jj As Integer
        Dim myFolders As COutlookFolders

        ' The folders are appended to the list already held by the target rule. Entries that list
        ' already holds are not removed here.
        myFolders = givenRule.MonitoredFolderList
        For jj = 0 To m_monitoredFoldersList.Count - 1
            myFolder = m_monitoredFoldersList.Item(jj)
            ' Each folder gets a new COutlookFolder with its name, full path, entry ID and store
            ' ID copied. Later changes to one rule's folder objects therefore do not reach the
            ' other rule.
            myFolderCopy = New COutlookFolder
            myFolderCopy.Name = myFolder.Name
            myFolderCopy.FullPathName = myFolder.FullPathName
            myFolderCopy.EntryId = myFolder.EntryId
            myFolderCopy.StoreId = myFolder.StoreId
            myFolders.Add(myFolderCopy)
            ' Setting the locals to Nothing only drops these references. The copy stays in the
            ' target's list, and the original stays in this rule's list.
            myFolderCopy = Nothing
            myFolder = Nothing
        Next

        givenRule.PDFFileOptionsSaveFolder = m_PDFFileOptionsSaveFolder
        givenRule.PDFFileOptionsSaveAllAsOneWanted = m_PDFFileOptionsSaveAllAsOneWanted
        givenRule.PDFFileOptionsMonolithicFileWanted = m_PDFFileOptionsMonolithicFileWanted
        givenRule.PDFFileOptionsMonolithicFileName = m_PDFFileOptionsMonolithicFileName
        givenRule.PDFFileOptionsSaveEmailWanted = m_PDFFileOptionsSaveEmailWanted
        givenRule.PDFFileOptionsSaveAttachmentsFolder = m_PDFFileOptionsSaveAttachmentsFolder
        givenRule.PDFFileOptionsSaveAttachmentsWanted = m_PDFFileOptionsSaveAttachmentsWanted
        givenRule.PDFFileOptionsIncludeEmailWithAttachments = m_PDFFileOptionsIncludeEmailWithAttachments
        givenRule.PDFFileOptionsIncludeEmailPosition = m_PDFFileOptionsIncludeEmailPosition
        givenRule.PDFFileOptionsPortfolioWanted = m_PDFFileOptionsPortfolioWanted
        givenRule.PDFFileOptionsRenameWanted = m_PDFFileOptionsRenameWanted
        givenRule.PDFFileOptionsRenameKeywords = m_PDFFileOptionsRenameKeywords
        givenRule.PDFFileOptionsRenameTruncateFields = m_PDFFileOptionsRenameTruncateFields
        givenRule.PDFFileOptionsRenameTruncateFieldsCount = m_PDFFileOptionsRenameTruncateFieldsCount
        givenRule.PDFFileOptionsFolderTruncateFields = m_PDFFileOptionsFolderTruncateFields
        ' This line and the three prompt-before-save lines further down assign the target's
        ' private fields directly, not through its properties. This works because private members
        ' are accessible from any instance of the same class.
        givenRule.m_PDFFileOptionsFolderTruncateFieldsCount = m_PDFFileOptionsFolderTruncateFieldsCount
        givenRule.PDFFileOptionsAttachmentsRenameKeywords = m_PDFFileOptionsAttachmentsRenameKeywords
        givenRule.PDFFileOptionsRenameOverwriteWanted = m_PDFFileOptionsRenameOverwriteWanted
        givenRule.PDFFileOptionsRenameDateFormat = m_PDFFileOptionsRenameDateFormat
        givenRule.PDFFileOptionsRenameTimeFormat = m_PDFFileOptionsRenameTimeFormat
        givenRule.PDFFileOptionsFolderWanted = m_PDFFileOptionsFolderWanted
        givenRule.PDFFileOptionsFolderKeywords = m_PDFFileOptionsFolderKeywords
        givenRule.PDFFileOptionsFolderPromptForText = m_PDFFileOptionsFolderPromptForText
        givenRule.PDFFileOptionsBates = m_PDFFileOptionsBates
        givenRule.PDFFileOptionsIncrementBatesAttachments = m_PDFFileOptionsIncrementBatesAttachments
        givenRule.PDFFileOptionsFolderDateFormat = m_PDFFileOptionsFolderDateFormat
        givenRule.PDFFileOptionsFolderTimeFormat = m_PDFFileOptionsFolderTimeFormat
        givenRule.PDFFileOptionsNativeAttachmentsAlwaysWanted = m_PDFFileOptionsNativeAttachmentsAlwaysWanted
        givenRule.PDFFileOptionsSaveAsPDFFormatWanted = m_PDFFileOptionsSaveAsPDFFormatWanted
        givenRule.PDFFileOptionsSaveAsTIFFormatWanted = m_PDFFileOptionsSaveAsTIFFormatWanted
        givenRule.m_PDFFileOptionsPromptBeforeFolderSaveWanted = m_PDFFileOptionsPromptBeforeFolderSaveWanted
        givenRule.m_PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted = m_PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted
        givenRule.m_PDFFileOptionsPromptBeforeFolderSavePortfolioWanted = m_PDFFileOptionsPromptBeforeFolderSavePortfolioWanted

        givenRule.EmailSettingsIncludeHeaderWanted = m_emailSettingsIncludeHeaderWanted
        givenRule.EmailSettingsHeaderStyle = m_emailSettingsHeaderStyle
        givenRule.EmailSettingsPageNumbersWanted = m_emailSettingsPageNumbersWanted
        givenRule.EmailSettingsPageNumberPosition = m_emailSettingsPageNumberPosition
        givenRule.EmailSettingsPageNumbersAlignment = m_emailSettingsPageNumbersAlignment
        givenRule.EmailSettingsIncludeAccountNameWanted = m_emailSettingsIncludeAccountNameWanted
        givenRule.EmailSettingsPaperSizeLetter = m_emailSettingsPaperSizeLetter
        givenRule.EmailSettingsCompressionLevel = m_emailSettingsCompressionLevel
        givenRule.EmailSettingsPDFVersion = m_emailSettingsPDFVersion

        givenRule.PortfolioSettingsPDFPortfolioFileName = m_portfolioSettingsPDFPortfolioFileName
        givenRule.PortfolioSettingsPDFPortfolioLayout = m_portfolioSettingsPDFPortfolioLayout
        givenRule.PortfolioSettingsPassword = m_portfolioSettingsPassword

        givenRule.ActionsMoveToFolderWanted = m_actionsMoveToFolderWanted
        givenRule.ActionsMoveToFolderName = m_actionsMoveToFolderName
        givenRule.ActionsMoveToFolderEntryId = m_actionsMoveToFolderEntryId
        givenRule.ActionsMoveToFolderStoreId = m_actionsMoveToFolderStoreId
        givenRule.ActionsExecuteProgramWanted = m_actionsExecuteProgramWanted
        givenRule.ActionsExecuteCustomWanted = m_actionsExecuteCustomWanted
        givenRule.ActionsExecuteCustom = m_actionsExecuteCustom
        givenRule.ActionsExecuteBuiltInCommand = m_actionsExecuteBuiltInCommand
        givenRule.ActionsExecuteBuiltInFolder = m_actionsExecuteBuiltInFolder
        givenRule.ActionsCategorySuccessfulWanted = m_actionsCategorySuccessfulWanted
        givenRule.ActionsCategoriesSuccessful = m_actionsCategoriesSuccessful
        givenRule.ActionsCategoryFailureWanted = m_actionsCategoryFailureWanted
        givenRule.ActionsCategoriesFailure = m_actionsCategoriesFailure
        givenRule.ActionsPostProcessEmail = m_actionsPostProcessEmail
        givenRule.ActionsPrintWanted = m_actionsPrintWanted
        givenRule.ActionsAutoPrintProRule = m_actionsAutoPrintProRule
        givenRule.ActionsWatermarkFooterWanted = m_actionsWatermarkFooterWanted
        givenRule.ActionsWatermarkFooterLeft = m_actionsWatermarkFooterLeft
        givenRule.ActionsWatermarkFooterCenter = m_actionsWatermarkFooterCenter
        givenRule.ActionsWatermarkFooterRight = m_actionsWatermarkFooterRight
        givenRule.ActionsWatermarkFooterFont = m_actionsWatermarkFooterFont
        givenRule.ActionsWatermarkFooterFontSize = m_actionsWatermarkFooterFontSize
        givenRule.ActionsWatermarkFooterCustomText1 = m_actionsWatermarkFooterCustomText1
        givenRule.ActionsWatermarkFooterCustomText2 = m_actionsWatermarkFooterCustomText2
        givenRule.ActionsWatermarkFooterFontBold = m_actionsWatermarkFooterFontBold
        givenRule.ActionsWatermarkFooterFontItalic = m_actionsWatermarkFooterFontItalic

        givenRule.ExceptionsMoveWanted = m_exceptionsMoveWanted
        givenRule.ExceptionsMoveToFolderName = m_exceptionsMoveToFolderName
        givenRule.ExceptionsMoveToFolderEntryId = m_exceptionsMoveToFolderEntryId
        givenRule.ExceptionsMoveToFolderStoreId = m_exceptionsMoveToFolderStoreId
        givenRule.ExceptionsIncludeFailedAttachmentsWanted = m_exceptionsIncludeFailedAttachmentsWanted

        givenRule.CustomActionsWanted = m_CustomActionsWanted
        givenRule.CustomActionsDebuggingWanted = m_CustomActionsDebuggingWanted
        givenRule.CustomActionsURL = m_CustomActionsURL
        givenRule.CustomActionsInsertClaimURL = m_CustomActionsInsertClaimURL
        givenRule.CustomActionsSystemID = m_CustomActionsSystemID
        givenRule.CustomActionsUserID = m_CustomActionsUserID
        givenRule.CustomActionsPassword = m_CustomActionsPassword
        givenRule.CustomActionsErrorEmailAddress = m_CustomActionsErrorEmailAddress

        ' Return leaves here, so the error handler below runs only when an error has been raised.
        Return True

ErrorHandler:
        CYSUtil.YSUtil_MsgBox("Error occurred.  Reason: " & Err.Description, MsgBoxResult.Ok, "SaveAsPDFPro.CRule.CopyRuleTo")

        Return (False)

    End Function

    ''' <summary>
    ''' Builds a sentence describing what the rule does to a matching email. Phrases are appended in
    ''' a fixed order: output formats, email and attachments, program to run, success and failure
    ''' categories, read, unread or delete, printing, and move-to folder. For a new rule the result
    ''' is 'Save as PDF the email and all attachments and mark the email as read'.
    ''' </summary>
    Public Function ActionsAsText() As String

        On Error GoTo ErrorHandler

        Dim myResult As String
        Dim errorInfo As String
        Dim actionsText As String

        ' Used only by the error handler. The normal path returns actionsText.
        myResult = "Save as PDF"

        actionsText = ""

        ' PDF and TIF combine into "Save as PDF and TIF". If neither is wanted, actionsText stays
        ' empty and the summary starts with the email/attachment phrase and its leading space.
        If m_PDFFileOptionsSaveAsPDFFormatWanted Then
            actionsText = "Save as PDF"

            If m_PDFFileOptionsSaveAsTIFFormatWanted Then
                actionsText = actionsText & " and TIF"
            End If

        Else
            If m_PDFFileOptionsSaveAsTIFFormatWanted Then
                actionsText = "Save as TIF"
            End If

        End If

        ' Either SaveAllAsOne or MonolithicFile alone produces ' the email and all attachments'.
        ' With only SaveEmail set the phrase is ' the email', and with only SaveAttachments it is
        ' ' all attachments'. When all four flags are clear, no phrase is added.
        If m_PDFFileOptionsSaveAllAsOneWanted Or m_PDFFileOptionsSaveEmailWanted Or m_PDFFileOptionsMonolithicFileWanted Then

            actionsText = actionsText & " the email"

            If m_PDFFileOptionsSaveAllAsOneWanted Or m_PDFFileOptionsSaveAttachmentsWanted Or m_PDFFileOptionsMonolithicFileWanted Then
                actionsText = actionsText & " and all attachments"
            End If
        Else
            If m_PDFFileOptionsSaveAllAsOneWanted Or m_PDFFileOptionsSaveAttachmentsWanted Or m_PDFFileOptionsMonolithicFileWanted Then
                actionsText = actionsText & " all attachments"
            End If
        End If


        ' The custom command takes precedence over the built-in one. Both are quoted as stored,
        ' with no escaping.
        If m_actionsExecuteProgramWanted Then

            If m_actionsExecuteCustomWanted Then
                actionsText = actionsText & " and execute '" & m_actionsExecuteCustom & "'"
            Else
                actionsText = actionsText & " and execute '" & m_actionsExecuteBuiltInCommand & "'"

            End If
        End If

        ' The success and failure categories are independent, so both clauses can appear one after
        ' the other.
        If m_actionsCategorySuccessfulWanted Then
            actionsText = actionsText & " and give the email the category '" & m_actionsCategoriesSuccessful & "' if successful conversion"
        End If
        If m_actionsCategoryFailureWanted Then
            actionsText = actionsText & " and give the email the category '" & m_actionsCategoriesFailure & "' if failure to convert"
        End If

        ' Only the three known codes add text, and at most one of them can apply.
        If m_actionsPostProcessEmail = m_optPostProcessing_read Then
            actionsText = actionsText & " and mark the email as read"
        Else
            If m_actionsPostProcessEmail = m_optPostProcessing_unread Then
                actionsText = actionsText & " and mark the email as unread"
            Else
                If m_actionsPostProcessEmail = m_optPostProcessing_delete Then
                    actionsText = actionsText & " and delete the email"
                End If
            End If
        End If
        If m_actionsPrintWanted Then
            actionsText = actionsText & " and print it using rule '" & m_actionsAutoPrintProRule & "'"
        End If

        ' The folder name is appended without quotes, unlike the other values in this sentence.
        If m_actionsMoveToFolderWanted Then
            actionsText = actionsText & " and move the email to folder " & m_actionsMoveToFolderName
        End If

        ActionsAsText = actionsText

        Exit Function

' On error the fixed text 'Save as PDF' set at the top is returned instead of the partial
' sentence.
ErrorHandler:
        errorInfo = "Error occurred.  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(errorInfo, MsgBoxResult.Ok, "SaveAsPDFProCRule.ActionsAsText")

        ActionsAsText = myResult

    End Function

    ''' <summary>
    ''' Delegates to COutlookFolders.AsAList with '; ' as the separator. This method has no error
    ''' handler, so an error here goes to the caller.
    ''' </summary>
    Public Function MonitoredFolderListAsText() As String

        MonitoredFolderListAsText = m_monitoredFoldersList.AsAList("; ")

    End Function

    ''' <summary>
    ''' Serializes the rule as a Rule element with one child element per setting. Each child goes on
    ''' its own line, indented two spaces and ended with CRLF. Text fields pass through XMLEncode.
    ''' Booleans are joined in as 'True' or 'False', numbers as digits, and dates through ToString,
    ''' which follows the current culture. The monitored folders are written by
    ''' COutlookFolders.ToXML right after the timed-rule elements. Any reader of this output depends
    ''' on these exact element names.
    ''' </summary>
    Public Function AsXML() As String

        On Error GoTo ErrorHandler

        Dim myResult As String, errorInfo As String, ruleXML As String

        myResult = ""

        ruleXML = "<Rule>" & vbCrLf
        ' The rule id is joined as plain digits. Integer and Boolean fields need no encoding
        ' because their text holds no XML special characters.
        ruleXML = ruleXML & "  <RuleId>" & m_ruleId & "</RuleId>" & vbCrLf
        ruleXML = ruleXML & "  <Enabled>" & m_enabled & "</Enabled>" & vbCrLf
        ruleXML = ruleXML & "  <RuleLocked>" & m_ruleLocked & "</RuleLocked>" & vbCrLf
        ruleXML = ruleXML & "  <Tag>" & XMLEncode(m_tag) & "</Tag>" & vbCrLf
        ' Date.ToString uses the current culture's date and time patterns, so the written text
        ' varies with the machine's regional settings.
        ruleXML = ruleXML & "  <DateCreated>" & m_dateCreated.ToString & "</DateCreated>" & vbCrLf
        ruleXML = ruleXML & "  <DateModified>" & m_dateModified.ToString & "</DateModified>" & vbCrLf
        ruleXML = ruleXML & "  <DateLastUsed>" & m_dateLastUsed.ToString & "</DateLastUsed>" & vbCrLf
        ruleXML = ruleXML & "  <ConditionTypeAllWanted>" & m_conditionTypeAllWanted & "</ConditionTypeAllWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ConditionTypeToWanted>" & m_conditionTypeToWanted & "</ConditionTypeToWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ConditionTypeSubjectWanted>" & m_conditionTypeSubjectWanted & "</ConditionTypeSubjectWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ConditionTypeBodyWanted>" & m_conditionTypeBodyWanted & "</ConditionTypeBodyWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ConditionTypeSenderWanted>" & m_conditionTypeSenderWanted & "</ConditionTypeSenderWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ConditionToValue>" & XMLEncode(m_conditionToValue) & "</ConditionToValue>" & vbCrLf
        ruleXML = ruleXML & "  <ConditionSubjectValue>" & XMLEncode(m_conditionSubjectValue) & "</ConditionSubjectValue>" & vbCrLf
        ruleXML = ruleXML & "  <ConditionBodyValue>" & XMLEncode(m_conditionBodyValue) & "</ConditionBodyValue>" & vbCrLf
        ruleXML = ruleXML & "  <ConditionSenderValue>" & XMLEncode(m_conditionSenderValue) & "</ConditionSenderValue>" & vbCrLf
        ruleXML = ruleXML & "  <EnabledTimedRuleWanted>" & m_EnabledTimedRuleWanted & "</EnabledTimedRuleWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ConditionSeriesInfo>" & XMLEncode(m_ConditionSeriesInfo) & "</ConditionSeriesInfo>" & vbCrLf
        ruleXML = ruleXML & "  <TimedRuleNextOccurrence>" & XMLEncode(m_TimedRuleNextOccurrence) & "</TimedRuleNextOccurrence>" & vbCrLf

        ' The two-space indent passed to ToXML lines its output up with the sibling elements. No
        ' line ending is added here after it.
        ruleXML = ruleXML & m_monitoredFoldersList.ToXML("  ")

        ruleXML = ruleXML & "  <PDFFileOptionsSaveFolder>" & XMLEncode(m_PDFFileOptionsSaveFolder) & "</PDFFileOptionsSaveFolder>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsSaveAllAsOneWanted>" & m_PDFFileOptionsSaveAllAsOneWanted & "</PDFFileOptionsSaveAllAsOneWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsMonolithicFileWanted>" & m_PDFFileOptionsMonolithicFileWanted & "</PDFFileOptionsMonolithicFileWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsMonolithicFileName>" & XMLEncode(m_PDFFileOptionsMonolithicFileName) & "</PDFFileOptionsMonolithicFileName>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsSaveEmailWanted>" & m_PDFFileOptionsSaveEmailWanted & "</PDFFileOptionsSaveEmailWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsSaveAttachmentsFolder>" & XMLEncode(m_PDFFileOptionsSaveAttachmentsFolder) & "</PDFFileOptionsSaveAttachmentsFolder>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsSaveAttachmentsWanted>" & m_PDFFileOptionsSaveAttachmentsWanted & "</PDFFileOptionsSaveAttachmentsWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsIncludeEmailWithAttachments>" & m_PDFFileOptionsIncludeEmailWithAttachments & "</PDFFileOptionsIncludeEmailWithAttachments>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsIncludeEmailPosition>" & XMLEncode(m_PDFFileOptionsIncludeEmailPosition) & "</PDFFileOptionsIncludeEmailPosition>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsPortfolioWanted>" & m_PDFFileOptionsPortfolioWanted & "</PDFFileOptionsPortfolioWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsRenameWanted>" & m_PDFFileOptionsRenameWanted & "</PDFFileOptionsRenameWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsRenameKeywords>" & XMLEncode(m_PDFFileOptionsRenameKeywords) & "</PDFFileOptionsRenameKeywords>" & vbCrLf
        ' On this line and a few others below, Boolean fields are handed to XMLEncode. Option
        ' Strict Off allows this without an explicit conversion.
        ruleXML = ruleXML & "  <PDFFileOptionsRenameTruncateFields>" & XMLEncode(m_PDFFileOptionsRenameTruncateFields) & "</PDFFileOptionsRenameTruncateFields>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsRenameTruncateFieldsCount>" & XMLEncode(m_PDFFileOptionsRenameTruncateFieldsCount) & "</PDFFileOptionsRenameTruncateFieldsCount>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsFolderTruncateFields>" & XMLEncode(m_PDFFileOptionsFolderTruncateFields) & "</PDFFileOptionsFolderTruncateFields>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsFolderTruncateFieldsCount>" & XMLEncode(m_PDFFileOptionsFolderTruncateFieldsCount) & "</PDFFileOptionsFolderTruncateFieldsCount>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsAttachmentsRenameKeywords>" & XMLEncode(m_PDFFileOptionsAttachmentsRenameKeywords) & "</PDFFileOptionsAttachmentsRenameKeywords>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsRenameOverwriteWanted>" & m_PDFFileOptionsRenameOverwriteWanted & "</PDFFileOptionsRenameOverwriteWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsRenameDateFormat>" & XMLEncode(m_PDFFileOptionsRenameDateFormat) & "</PDFFileOptionsRenameDateFormat>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsRenameTimeFormat>" & XMLEncode(m_PDFFileOptionsRenameTimeFormat) & "</PDFFileOptionsRenameTimeFormat>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsFolderWanted>" & m_PDFFileOptionsFolderWanted & "</PDFFileOptionsFolderWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsFolderKeywords>" & XMLEncode(m_PDFFileOptionsFolderKeywords) & "</PDFFileOptionsFolderKeywords>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsFolderPromptForText>" & XMLEncode(m_PDFFileOptionsFolderPromptForText) & "</PDFFileOptionsFolderPromptForText>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsBates>" & XMLEncode(m_PDFFileOptionsBates) & "</PDFFileOptionsBates>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsIncrementBatesAttachments>" & XMLEncode(m_PDFFileOptionsIncrementBatesAttachments) & "</PDFFileOptionsIncrementBatesAttachments>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsFolderDateFormat>" & XMLEncode(m_PDFFileOptionsFolderDateFormat) & "</PDFFileOptionsFolderDateFormat>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsFolderTimeFormat>" & XMLEncode(m_PDFFileOptionsFolderTimeFormat) & "</PDFFileOptionsFolderTimeFormat>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsNativeAttachmentsAlwaysWanted>" & m_PDFFileOptionsNativeAttachmentsAlwaysWanted & "</PDFFileOptionsNativeAttachmentsAlwaysWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsSaveAsPDFFormatWanted>" & m_PDFFileOptionsSaveAsPDFFormatWanted & "</PDFFileOptionsSaveAsPDFFormatWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsSaveAsTIFFormatWanted>" & m_PDFFileOptionsSaveAsTIFFormatWanted & "</PDFFileOptionsSaveAsTIFFormatWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsPromptBeforeFolderSaveWanted>" & m_PDFFileOptionsPromptBeforeFolderSaveWanted & "</PDFFileOptionsPromptBeforeFolderSaveWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted>" & m_PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted & "</PDFFileOptionsPromptBeforeFolderSaveAttachmentsWanted>" & vbCrLf
        ruleXML = ruleXML & "  <PDFFileOptionsPromptBeforeFolderSavePortfolioWanted>" & m_PDFFileOptionsPromptBeforeFolderSavePortfolioWanted & "</PDFFileOptionsPromptBeforeFolderSavePortfolioWanted>" & vbCrLf

        ruleXML = ruleXML & "  <EmailSettingsIncludeHeaderWanted>" & m_emailSettingsIncludeHeaderWanted & "</EmailSettingsIncludeHeaderWanted>" & vbCrLf
        ruleXML = ruleXML & "  <EmailSettingsHeaderStyle>" & XMLEncode(m_emailSettingsHeaderStyle) & "</EmailSettingsHeaderStyle>" & vbCrLf
        ruleXML = ruleXML & "  <EmailSettingsPageNumbersWanted>" & m_emailSettingsPageNumbersWanted & "</EmailSettingsPageNumbersWanted>" & vbCrLf
        ruleXML = ruleXML & "  <EmailSettingsPageNumberPosition>" & XMLEncode(m_emailSettingsPageNumberPosition) & "</EmailSettingsPageNumberPosition>" & vbCrLf
        ruleXML = ruleXML & "  <EmailSettingsPageNumbersAlignment>" & XMLEncode(m_emailSettingsPageNumbersAlignment) & "</EmailSettingsPageNumbersAlignment>" & vbCrLf
        ruleXML = ruleXML & "  <EmailSettingsIncludeAccountNameWanted>" & m_emailSettingsIncludeAccountNameWanted & "</EmailSettingsIncludeAccountNameWanted>" & vbCrLf
        ' The WdPaperSize value is joined as its underlying number, not as its enumeration name.
        ruleXML = ruleXML & "  <EmailSettingsPaperSizeLetter>" & m_emailSettingsPaperSizeLetter & "</EmailSettingsPaperSizeLetter>" & vbCrLf
        ruleXML = ruleXML & "  <EmailSettingsCompressionLevel>" & XMLEncode(m_emailSettingsCompressionLevel) & "</EmailSettingsCompressionLevel>" & vbCrLf
        ruleXML = ruleXML & "  <EmailSettingsPDFVersion>" & XMLEncode(m_emailSettingsPDFVersion) & "</EmailSettingsPDFVersion>" & vbCrLf

        ruleXML = ruleXML & "  <PortfolioSettingsPDFPortfolioFileName>" & XMLEncode(m_portfolioSettingsPDFPortfolioFileName) & "</PortfolioSettingsPDFPortfolioFileName>" & vbCrLf
        ruleXML = ruleXML & "  <PortfolioSettingsPDFPortfolioLayout>" & XMLEncode(m_portfolioSettingsPDFPortfolioLayout) & "</PortfolioSettingsPDFPortfolioLayout>" & vbCrLf
        ruleXML = ruleXML & "  <PortfolioSettingsPassword>" & XMLEncode(m_portfolioSettingsPassword) & "</PortfolioSettingsPassword>" & vbCrLf

        ruleXML = ruleXML & "  <ActionsMoveToFolderWanted>" & m_actionsMoveToFolderWanted & "</ActionsMoveToFolderWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsMoveToFolderName>" & XMLEncode(m_actionsMoveToFolderName) & "</ActionsMoveToFolderName>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsMoveToFolderEntryId>" & XMLEncode(m_actionsMoveToFolderEntryId) & "</ActionsMoveToFolderEntryId>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsMoveToFolderStoreId>" & XMLEncode(m_actionsMoveToFolderStoreId) & "</ActionsMoveToFolderStoreId>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsExecuteProgramWanted>" & m_actionsExecuteProgramWanted & "</ActionsExecuteProgramWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsExecuteCustomWanted>" & m_actionsExecuteCustomWanted & "</ActionsExecuteCustomWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsExecuteCustom>" & XMLEncode(m_actionsExecuteCustom) & "</ActionsExecuteCustom>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsExecuteBuiltInCommand>" & XMLEncode(m_actionsExecuteBuiltInCommand) & "</ActionsExecuteBuiltInCommand>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsExecuteBuiltInFolder>" & XMLEncode(m_actionsExecuteBuiltInFolder) & "</ActionsExecuteBuiltInFolder>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsCategorySuccessfulWanted>" & m_actionsCategorySuccessfulWanted & "</ActionsCategorySuccessfulWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsCategoriesSuccessful>" & XMLEncode(m_actionsCategoriesSuccessful) & "</ActionsCategoriesSuccessful>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsCategoryFailureWanted>" & m_actionsCategoryFailureWanted & "</ActionsCategoryFailureWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsCategoriesFailure>" & XMLEncode(m_actionsCategoriesFailure) & "</ActionsCategoriesFailure>" & vbCrLf
        ' The post-processing code is written as its integer value, the same number ActionsAsText
        ' compares.
        ruleXML = ruleXML & "  <ActionsPostProcessEmail>" & m_actionsPostProcessEmail & "</ActionsPostProcessEmail>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsPrintWanted>" & m_actionsPrintWanted & "</ActionsPrintWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsAutoPrintProRule>" & XMLEncode(m_actionsAutoPrintProRule) & "</ActionsAutoPrintProRule>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsWatermarkFooterWanted>" & m_actionsWatermarkFooterWanted & "</ActionsWatermarkFooterWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsWatermarkFooterLeft>" & XMLEncode(m_actionsWatermarkFooterLeft) & "</ActionsWatermarkFooterLeft>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsWatermarkFooterCenter>" & XMLEncode(m_actionsWatermarkFooterCenter) & "</ActionsWatermarkFooterCenter>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsWatermarkFooterRight>" & XMLEncode(m_actionsWatermarkFooterRight) & "</ActionsWatermarkFooterRight>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsWatermarkFooterFont>" & XMLEncode(m_actionsWatermarkFooterFont) & "</ActionsWatermarkFooterFont>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsWatermarkFooterFontSize>" & XMLEncode(m_actionsWatermarkFooterFontSize) & "</ActionsWatermarkFooterFontSize>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsWatermarkFooterCustomText1>" & XMLEncode(m_actionsWatermarkFooterCustomText1) & "</ActionsWatermarkFooterCustomText1>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsWatermarkFooterCustomText2>" & XMLEncode(m_actionsWatermarkFooterCustomText2) & "</ActionsWatermarkFooterCustomText2>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsWatermarkFooterFontBold>" & m_actionsWatermarkFooterFontBold & "</ActionsWatermarkFooterFontBold>" & vbCrLf
        ruleXML = ruleXML & "  <ActionsWatermarkFooterFontItalic>" & m_actionsWatermarkFooterFontItalic & "</ActionsWatermarkFooterFontItalic>" & vbCrLf
        ruleXML = ruleXML & "  <ExceptionsMoveWanted>" & m_exceptionsMoveWanted & "</ExceptionsMoveWanted>" & vbCrLf
        ruleXML = ruleXML & "  <ExceptionsMoveToFolderName>" & XMLEncode(m_exceptionsMoveToFolderName) & "</ExceptionsMoveToFolderName>" & vbCrLf
        ruleXML = ruleXML & "  <ExceptionsMoveToFolderEntryId>" & XMLEncode(m_exceptionsMoveToFolderEntryId) & "</ExceptionsMoveToFolderEntryId>" & vbCrLf
        ruleXML = ruleXML & "  <ExceptionsMoveToFolderStoreId>" & XMLEncode(m_exceptionsMoveToFolderStoreId) & "</ExceptionsMoveToFolderStoreId>" & vbCrLf
        ruleXML = ruleXML & "  <ExceptionsIncludeFailedAttachmentsWanted>" & m_exceptionsIncludeFailedAttachmentsWanted & "</ExceptionsIncludeFailedAttachmentsWanted>" & vbCrLf

        ruleXML = ruleXML & "  <CustomActionsWanted>" & m_CustomActionsWanted & "</CustomActionsWanted>" & vbCrLf
        ruleXML = ruleXML & "  <CustomActionsDebuggingWanted>" & m_CustomActionsDebuggingWanted & "</CustomActionsDebuggingWanted>" & vbCrLf
        ruleXML = ruleXML & "  <CustomActionsURL>" & XMLEncode(m_CustomActionsURL) & "</CustomActionsURL>" & vbCrLf
        ruleXML = ruleXML & "  <CustomActionsInsertClaimURL>" & XMLEncode(m_CustomActionsInsertClaimURL) & "</CustomActionsInsertClaimURL>" & vbCrLf
        ruleXML = ruleXML & "  <CustomActionsSystemID>" & XMLEncode(m_CustomActionsSystemID) & "</CustomActionsSystemID>" & vbCrLf
        ruleXML = ruleXML & "  <CustomActionsUserID>" & XMLEncode(m_CustomActionsUserID) & "</CustomActionsUserID>" & vbCrLf
        ruleXML = ruleXML & "  <CustomActionsPassword>" & XMLEncode(m_CustomActionsPassword) & "</CustomActionsPassword>" & vbCrLf
        ruleXML = ruleXML & "  <CustomActionsErrorEmailAddress>" & XMLEncode(m_CustomActionsErrorEmailAddress) & "</CustomActionsErrorEmailAddress>" & vbCrLf

        ' The closing tag also ends with CRLF, so several rules can be concatenated one after
        ' another.
        ruleXML = ruleXML & "</Rule>" & vbCrLf
        AsXML = ruleXML

        Exit Function

' On error an empty string is returned rather than partial XML, so a caller that writes out the
' result saves nothing for this rule.
ErrorHandler:
        errorInfo = "Error occurred.  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(errorInfo, MsgBoxResult.Ok, "SaveAsPDFProCRule.AsXML")

        AsXML = myResult


    End Function

    ''' <summary>
    ''' Decides whether an email satisfies the rule. A disabled rule never matches, and with the
    ''' all-flag set every email matches. Otherwise subject, body, To and sender are tested in that
    ''' order, each only if its flag is on. Every block runs only while myResults is still True, so
    ''' the first failing test skips the rest. Each comparison goes through
    ''' CYSUtil.YSUtil_CompareFilter and is logged with WriteToLog.
    ''' </summary>
    Public Function IsAMatch(ByVal myRDOEmail As Redemption.RDOMail) As Boolean

        Dim myResults As Boolean
        Dim myContents As String
        Dim myAMessage As String

        On Error GoTo ErrorHandler
        ' Starts as True, so an enabled rule with no condition flag set matches every email.
        myResults = True

        If m_enabled = False Then
            IsAMatch = False
            Exit Function
        End If

        If m_conditionTypeAllWanted = True Then
            'Do nothing; rule requirements will be matched
        Else

            If myResults Then
                If m_conditionTypeSubjectWanted = True Then
                    ' For example, if the subject does not pass the filter, myResults becomes
                    ' False and the body, To and sender blocks are all skipped. The result is
                    ' still logged here.
                    If CYSUtil.YSUtil_CompareFilter(myRDOEmail.Subject, m_conditionSubjectValue) = False Then
                        myResults = False
                    End If
                    myAMessage = "Comparing email subject: " & myRDOEmail.Subject & " vs " & m_conditionSubjectValue & ": " & CStr(myResults)
                    WriteToLog("CRule.IsAMatch", myAMessage)
                End If
            End If

            If myResults Then
                If m_conditionTypeBodyWanted = True Then
                    ' The plain-text body is compared when it is not empty. Only an email with an
                    ' empty plain body is compared through its HTML body, so in that case the
                    ' markup is part of what the filter sees.
                    If myRDOEmail.Body <> "" Then
                        myContents = myRDOEmail.Body
                    Else
                        myContents = myRDOEmail.HTMLBody
                    End If
                    If CYSUtil.YSUtil_CompareFilter(myContents, m_conditionBodyValue) = False Then
                        myResults = False
                    End If
                    myAMessage = "Comparing email body: " & myRDOEmail.Body & " vs " & m_conditionBodyValue & ": " & CStr(myResults)
                    WriteToLog("CRule.IsAMatch", myAMessage)
                End If
            End If

            If myResults Then
                If m_conditionTypeToWanted = True Then
                    'Loop through each of the recipients -- If we find it, we are good.  If it is not, we fail

                    myAMessage = "Looking for: " & m_conditionToValue
                    WriteToLog("CRule.IsAMatch", myAMessage)

                    Dim foundIt As Boolean
                    Dim index As Integer
                    foundIt = False

                    ' Recipients are numbered from 1. The condition passes when any one
                    ' recipient's display name or SMTP address passes the filter. The name is
                    ' checked first, and the loop stops at the first hit. With no recipients the
                    ' loop body never runs, foundIt stays False, and the condition fails.
                    With myRDOEmail.Recipients
                        For index = 1 To .Count
                            With .Item(index)
                                myAMessage = "Comparing email To: " & .Name & " [" & .SMTPAddress & "]"
                                WriteToLog("CRule.IsAMatch", myAMessage)
                                If CYSUtil.YSUtil_CompareFilter(.Name, m_conditionToValue) <> False Then
                                    foundIt = True
                                    Exit For
                                End If
                                If CYSUtil.YSUtil_CompareFilter(.SMTPAddress, m_conditionToValue) <> False Then
                                    foundIt = True
                                    Exit For
                                End If
                            End With
                        Next
                        myAMessage = "Found it: " & foundIt
                        WriteToLog("CRule.IsAMatch", myAMessage)
                        If foundIt = True Then
                            myResults = True
                        Else
                            myResults = False
                        End If

                    End With

                End If
            End If

            If myResults Then
                If m_conditionTypeSenderWanted = True Then
                    ' The sender is checked in two stages. If SenderName passes the filter, the
                    ' method logs and returns True at once. Otherwise an address is tried, and
                    ' that comparison alone decides the result.
                    If CYSUtil.YSUtil_CompareFilter(myRDOEmail.SenderName, m_conditionSenderValue) = False Then
                        myResults = False
                    Else
                        myAMessage = "Comparing email senderName: " & myRDOEmail.SenderName & " vs " & m_conditionSenderValue & ": " & CStr(myResults)
                        WriteToLog("CRule.IsAMatch", myAMessage)

                        ' Returning here skips the address checks and the final assignment. Every
                        ' earlier enabled condition has already passed, so True is the right
                        ' result.
                        IsAMatch = myResults
                        Exit Function
                    End If

                    myAMessage = "Comparing email senderName: " & myRDOEmail.SenderName & " vs " & m_conditionSenderValue & ": " & CStr(myResults)
                    WriteToLog("CRule.IsAMatch", myAMessage)

                    Dim mySender As Redemption.RDOAddressEntry
                    ' When the sender's address entry is available, its SMTP address is compared.
                    ' When it is Nothing, the email's SenderEmailAddress is compared instead.
                    mySender = myRDOEmail.Sender
                    If Not mySender Is Nothing Then
                        If CYSUtil.YSUtil_CompareFilter(mySender.SMTPAddress, m_conditionSenderValue) = False Then
                            myResults = False
                        Else
                            ' Resetting myResults to True is needed because the failed name
                            ' comparison above set it to False. Without it a matching address
                            ' would still be rejected.
                            myResults = True
                        End If

                        myAMessage = "Comparing email SMTPAddress: " & mySender.SMTPAddress & " vs " & m_conditionSenderValue & ": " & CStr(myResults)

                        WriteToLog("CRule.IsAMatch", myAMessage)

                        mySender = Nothing
                    Else
                        If CYSUtil.YSUtil_CompareFilter(myRDOEmail.SenderEmailAddress, m_conditionSenderValue) = False Then
                            myResults = False
                        Else
                            myResults = True
                        End If

                        myAMessage = "Comparing email senderAddress: " & myRDOEmail.SenderEmailAddress & " vs " & m_conditionSenderValue & ": " & CStr(myResults)

                        WriteToLog("CRule.IsAMatch", myAMessage)

                    End If
                End If
            End If

        End If

        IsAMatch = myResults

        Exit Function

' Shows the error and returns False, so an email whose conditions could not be read does not
' match and the rule's actions do not run on it.
ErrorHandler:
        myAMessage = "Error occurred.  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(myAMessage, 0, "SaveAsPDFPro.CRule.IsAMatch")

        IsAMatch = False
    End Function

    ''' <summary>
    ''' Tells whether a folder is one the rule watches. A Nothing folder counts as monitored.
    ''' Otherwise the folder must match a listed entry both by entry ID, compared through the
    ''' session's CompareEntryIDs, and by an exact store ID string. An empty list gives False.
    ''' </summary>
    Public Function IsAMonitoredFolder(ByVal myRDOSession As Redemption.RDOSession, ByVal myFolder As COutlookFolder) As Boolean

        Dim match As Boolean
        Dim myMonitoredFolder As COutlookFolder

        Dim index As Integer

        On Error GoTo ErrorHandler

        ' Starting at True is what makes the Nothing case return True, because that branch leaves
        ' match unchanged.
        match = True

        If myFolder Is Nothing Then
        Else
            match = False
            For index = 0 To m_monitoredFoldersList.Count - 1
                myMonitoredFolder = m_monitoredFoldersList.Item(index)
                ' And evaluates both sides, so CompareEntryIDs is called for every entry even when
                ' the store IDs differ. A folder whose entry ID compares equal but whose store ID
                ' differs does not match.
                If myRDOSession.CompareEntryIDs(myMonitoredFolder.EntryId, myFolder.EntryId) And myMonitoredFolder.StoreId = myFolder.StoreId Then
                    ' Return True leaves at the first match without scanning the rest of the list.
                    Return True
                End If
            Next
        End If

        IsAMonitoredFolder = match

        Exit Function

' On error the message is shown and the current match value is returned. It is False once the loop
' has begun, so a failed comparison counts as not monitored.
ErrorHandler:
        Dim errorInfo As String
        errorInfo = "Error occurred.  Reason: " & Err.Description
        CYSUtil.YSUtil_MsgBox(errorInfo, 0, "SaveAsPDFPro.CRule.IsAMonitoredFolder")

        IsAMonitoredFolder = match

    End Function

End Class
End Namespace
