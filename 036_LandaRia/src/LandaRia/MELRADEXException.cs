using System;
using System.IO;
using System.Data;

namespace LandaRia
{
    /// <summary>
    ///  MELRADEX exception class with all of the bells and whistles (ex. automatic detailed logging)
    /// </summary>
    [Serializable()]
    public partial class MELRADEXException : Exception
    {
        /// <summary>
        /// 0 means no number. A negative value is treated as an API error code and decoded into the
        /// message.
        /// </summary>
        private int m_ErrNumber;

        private MELRADEXBase.EventSeverity m_EventSeverity;
        private MELRADEXBase.EventCategory m_EventCategory;

        /// <summary>
        /// MELRADEX common class object if available
        /// </summary>
        protected MELRADEXBase m_cMELRADEX { get; set; }

        #region "Constructors"

        /// <summary>
        /// Initializes a new instance of the <see cref="MELRADEXException" /> class.
        /// </summary>
        /// <param name="cMELRADEX">MELRADEX common class object if available.</param>
        /// <param name="Message">The message.</param>
        /// <param name="ErrNumber">The error number</param>
        public MELRADEXException(MELRADEXBase cMELRADEX, string Message, int ErrNumber = 0)
            : this(cMELRADEX, Message, true, ErrNumber)
        {
        }

        /// <summary>
        /// These start as empty strings so Contains and Length can be used without null checks.
        /// </summary>
        private string m_Message = "";
        private string m_StackTrace = "";

        /// <summary>
        /// Initializes a new instance of the <see cref="MELRADEXException" /> class.
        /// </summary>
        /// <param name="cMELRADEX">MELRADEX common class object if available.</param>
        /// <param name="Message">The message.</param>
        /// <param name="Trace">Log this exception</param>
        /// <param name="ErrNumber">The error number</param>
        public MELRADEXException(MELRADEXBase cMELRADEX, string Message, bool Trace, int ErrNumber = 0)
            : base()
        {
            // to avoid exceptions on the constructors
            // ...also want to call the log msg method directly
            //   because it will change the ex number and msg type
            // ...must not call anything else that can throw an exception
            m_cMELRADEX = cMELRADEX;
            m_Message = Message;
            m_ErrNumber = ErrNumber;

            // Decoding happens before the stack trace and logging so the logged text already
            // includes the decoded API message.
            AddDecodedAPIError();

            // When both the number and the message are empty, there is no stack trace and no log
            // entry.
            if (m_ErrNumber != 0 || !string.IsNullOrWhiteSpace(m_Message)) {
                if ((m_cMELRADEX != null)) {
                    // this adds the trace info
                    m_StackTrace = MELRADEXBase.StackTrace(m_cMELRADEX.DebugMode, 2);
                }
                else {
                    m_StackTrace = MELRADEXBase.StackTrace(false, 2);
                }

                // only log if Trace is true (basically Trace leaves out the std 'handled' exception messages).
                if (Trace && (m_cMELRADEX != null) && m_cMELRADEX.cMELRADEXLog.LogIsActive)
                    m_cMELRADEX.cMELRADEXLog.InsertMsg(ToString(), true, true);
            }
        }

        /// <summary>
        /// These are printed by ToString only when nonzero, and they do not affect the number or
        /// severity.
        /// </summary>
        public Int16 AppValue1 { get; set; }
        public Int16 AppValue2 { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="MELRADEXException" /> class.
        /// </summary>
        /// <param name="Message">The exception message</param>
        /// <param name="InnerException">The exception that is the cause of the current exception, or a null reference.</param>
        public MELRADEXException(string Message, Exception InnerException)
            : this(Message, InnerException, true)
        {
            // call the other constructor for logging
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MELRADEXException" /> class.
        /// </summary>
        /// <param name="Message">The exception message</param>
        /// <param name="InnerException">The exception that is the cause of the current exception, or a null reference.</param>
        /// <param name="Trace">Log this exception</param>
        public MELRADEXException(string Message, Exception InnerException, bool Trace)
            : base("", InnerException)
        {
            // to avoid exceptions on the constructors
            // ...also want to call the log msg method directly
            //   because it will change the ex number and msg type
            // ...must not call anything else that can throw an exception

            m_ErrNumber = 1010; // this is an InnerException
            m_EventCategory = MELRADEXBase.EventCategory.Exception;
            m_EventSeverity = MELRADEXBase.EventSeverity.Event_Warning;
            // A null message is stored as empty so the later Contains and append calls work on a
            // string.
            m_Message = (Message == null ? "" : Message);
            // The inner exception's trace is reused with parenthesized parts stripped. The current
            // call stack is captured only if that leaves nothing.
            m_StackTrace = (InnerException == null ? "" : MELRADEXBase.MELRADEX_RemoveStringsInParens(InnerException.StackTrace));
            if (string.IsNullOrWhiteSpace(m_StackTrace)) {
                if (m_cMELRADEX != null)
                    m_StackTrace = MELRADEXBase.StackTrace(m_cMELRADEX.DebugMode, 2);
                else
                    m_StackTrace = MELRADEXBase.StackTrace(false, 2);
            }

            // This constructor has no common object, so it logs through the global instance, and
            // only once that instance is initialized.
            if (Trace && MELRADEXBaseSource.IsMELRADEXCommonInitialized && MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.LogIsActive)
                MELRADEXBaseSource.cMELRADEX.cMELRADEXLog.InsertMsg(ToString(), true, true);
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MELRADEXException" /> class.
        /// </summary>
        /// <param name="cMELRADEX">MELRADEX common class object if available.</param>
        /// <param name="Exception">Exception object</param>
        /// <param name="Number">Exception or System error number</param>
        /// <param name="Desc">Description of the error</param>
        /// <param name="EventSeverity">Severity code</param>
        /// <param name="EventCategory">Type of error</param>
        /// <param name="Suffix">Suffix appended to end of message</param>
        public MELRADEXException(MELRADEXBase cMELRADEX, Exception Exception = null, int Number = 0, string Desc = "", MELRADEXBase.EventSeverity EventSeverity = MELRADEXBase.EventSeverity.Event_Warning, MELRADEXBase.EventCategory EventCategory = MELRADEXBase.EventCategory.Exception, string Suffix = "")
            : this(cMELRADEX, true, Exception, Number, Desc, EventSeverity, EventCategory, Suffix)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MELRADEXException" /> class.
        /// </summary>
        /// <param name="cMELRADEX">MELRADEX common class object if available.</param>
        /// <param name="Trace">Log this exception</param>
        /// <param name="Exception">Exception object</param>
        /// <param name="Number">Exception or System error number</param>
        /// <param name="Desc">Description of the problem</param>
        /// <param name="EventSeverity">Severity code</param>
        /// <param name="EventCategory">Type of error</param>
        /// <param name="Suffix">Suffix appended to end of message</param>
        public MELRADEXException(MELRADEXBase cMELRADEX, bool Trace, Exception Exception = null, int Number = 0, string Desc = "", MELRADEXBase.EventSeverity EventSeverity = MELRADEXBase.EventSeverity.Event_Warning, MELRADEXBase.EventCategory EventCategory = MELRADEXBase.EventCategory.Exception, string Suffix = "")
            : base()
        {
            // to avoid exceptions on the constructors
            // ...also want to call the log msg method directly
            //   because it will change the ex number and msg type
            // ...must not call anything else that can throw an exception

            m_cMELRADEX = cMELRADEX;

            // A stack trace is captured only at Error severity or above. The trace is full,
            // regardless of debug mode, and the current-frame trace is the fallback when the
            // exception carries none.
            if (EventSeverity >= MELRADEXBase.EventSeverity.Event_Error) {
                if (Exception == null) {
                    m_StackTrace = MELRADEXBase.StackTrace(true, 2);
                }
                else {
                    m_StackTrace = MELRADEXBase.MELRADEX_RemoveStringsInParens(Exception.StackTrace);
                    if (string.IsNullOrWhiteSpace(m_StackTrace)) {
                        m_StackTrace = MELRADEXBase.StackTrace(true, 2);
                    }
                }
            }
            else {
                // Below Error the trace stays empty. ToString prints a trace only when one exists,
                // so warnings stay short single entries.
                m_StackTrace = ""; // no traces on lower levels or we'd convert short messages to long message
            }

            // AddNew must run before logging so that ToString reflects the merged number, message
            // and severity.
            AddNew(Exception, Number, Desc, EventSeverity, EventCategory, Suffix);

            if (Trace && (m_cMELRADEX != null) && m_cMELRADEX.cMELRADEXLog.LogIsActive) {
                string Msg = ToString();
                // add some stats to help with serious crashes
                if (this.EventSeverity >= MELRADEXBase.EventSeverity.Event_Fatal_Error && !Message.Contains("Threads=")) {
                    var p = System.Diagnostics.Process.GetCurrentProcess();
                    // PrivateMemorySize and WorkingSet are passed through FormatByteCount, while
                    // the thread and handle counts use n0 grouping.
                    Msg += Environment.NewLine + string.Format("Threads={0:n0}, HandleCount={1:n0}, PrivateMemorySize={2}, WorkingSet={3}", p.Threads.Count, p.HandleCount, MELRADEXBase.FormatByteCount(p.PrivateMemorySize64), MELRADEXBase.FormatByteCount(p.WorkingSet64));
                }
                m_cMELRADEX.cMELRADEXLog.InsertMsg(Msg, true, true);
            }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MELRADEXException" /> class.
        /// </summary>
        /// <param name="cMELRADEX">MELRADEX common class object if available.</param>
        /// <param name="EventSeverity">Severity code</param>
        /// <param name="EventCategory">Type of error</param>
        /// <param name="Message">Exception message</param>
        /// <param name="ErrNumber">Exception or System error number</param>
        /// <param name="StackTrace">Stack trace</param>
        /// <param name="InnerException">The exception that is the cause of the current exception, or a null reference.</param>
        public MELRADEXException(MELRADEXBase cMELRADEX, MELRADEXBase.EventSeverity EventSeverity, MELRADEXBase.EventCategory EventCategory, string Message, int ErrNumber, string StackTrace, Exception InnerException = null)
            : this(cMELRADEX, EventSeverity, EventCategory, Message, ErrNumber, StackTrace, true, InnerException)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MELRADEXException" /> class.
        /// </summary>
        /// <param name="cMELRADEX">MELRADEX common class object if available.</param>
        /// <param name="EventSeverity">Severity code</param>
        /// <param name="EventCategory">Type of error</param>
        /// <param name="Message">Exception message</param>
        /// <param name="ErrNumber">Exception or System error number</param>
        /// <param name="StackTrace">Stack trace</param>
        /// <param name="Trace">Log this exception</param>
        /// <param name="InnerException">The exception that is the cause of the current exception, or a null reference.</param>
        public MELRADEXException(MELRADEXBase cMELRADEX, MELRADEXBase.EventSeverity EventSeverity, MELRADEXBase.EventCategory EventCategory, string Message, int ErrNumber, string StackTrace, bool Trace, Exception InnerException = null)
            : base("", InnerException)
        {
            // to avoid exceptions on the constructors
            // ...also want to call the log msg method directly
            //   because it will change the ex number and msg type
            // ...must not call anything else that can throw an exception

            m_cMELRADEX = cMELRADEX;
            // The number, severity, category, message and trace are taken as given. Only an empty
            // trace is replaced.
            m_ErrNumber = ErrNumber;
            m_EventSeverity = EventSeverity;
            m_EventCategory = EventCategory;
            m_Message = Message;
            m_StackTrace = StackTrace;
            if (string.IsNullOrWhiteSpace(m_StackTrace)) {
                if (m_cMELRADEX != null)
                    m_StackTrace = MELRADEXBase.StackTrace(m_cMELRADEX.DebugMode, 2);
                else
                    m_StackTrace = MELRADEXBase.StackTrace(false, 2);
            }

            // A negative ErrNumber adds its decoded API text to the message here, just as the
            // first constructor does.
            AddDecodedAPIError();

            if (Trace && (m_cMELRADEX != null) && m_cMELRADEX.cMELRADEXLog.LogIsActive)
                m_cMELRADEX.cMELRADEXLog.InsertMsg(ToString(), true, true);
        }
        #endregion

        /// <summary>
        /// Clears the exception object and sets with new parameters.
        /// </summary>
        /// <param name="Exception">Exception object</param>
        /// <param name="Number">Exception or System error number</param>
        /// <param name="Desc">Description of the problem</param>
        /// <param name="EventSeverity">Severity code</param>
        /// <param name="EventCategory">Type of error</param>
        /// <param name="Suffix">Suffix appended to end of message</param>
        public void AddNew(Exception Exception = null, int Number = 0, string Desc = "", MELRADEXBase.EventSeverity EventSeverity = MELRADEXBase.EventSeverity.Event_Warning, MELRADEXBase.EventCategory EventCategory = MELRADEXBase.EventCategory.Exception, string Suffix = "")
        {
            int ExNumber;
            int APIError = 0;
            string APIMsg = "";
            MELRADEXException MELRADEXEx = null;

            // get the exit code and error number from the exception

            // if a MELRADEX_Exception is passed then copy the values from it
            if ((Exception != null) && (Exception is MELRADEXException)) {
                MELRADEXEx = (MELRADEXException)Exception;
                // Zero means the caller explicitly passed no severity, because the parameter
                // defaults to Warning. In that case the wrapped exception's severity and category
                // are inherited.
                if (EventSeverity == 0) {
                    EventSeverity = MELRADEXEx.EventSeverity;
                    EventCategory = MELRADEXEx.EventCategory;
                }
            }

            // The exception type is mapped to a code only when the caller gave no number. An
            // explicit Number always takes precedence over the type of the exception.
            if ((Number == 0) && (Exception != null)) {
                // Exception constructor
                if (MELRADEXEx != null) // check if MELRADEX Exception
                {
                    ExNumber = MELRADEXEx.ErrNumber;
                    // A wrapped exception of this type that has no number of its own still gets a
                    // fixed nonzero code, so the wrapper is never left at 0.
                    if (ExNumber == 0)
                        ExNumber = 1046;
                }
                else if (Exception is UnauthorizedAccessException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Path_Access;
                }
                else if (Exception is NullReferenceException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Ref_Null_Exception;
                }
                else if (Exception is AppDomainUnloadedException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.AppDomain_Unloaded_Exception;
                }
                else if (Exception is ApplicationException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.AppDomain_Unloaded_Exception;
                }
                else if (Exception is ArgumentException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Argument_Exception;
                }
                else if (Exception is ArgumentNullException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Argument_Null_Exception;
                }
                else if (Exception is ArgumentOutOfRangeException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Argument_Out_Of_Range_Exception;
                }
                else if (Exception is ArithmeticException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Arithmetic_Exception;
                }
                else if (Exception is ArrayTypeMismatchException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Array_Type_Mismatch_Exception;
                }
                else if (Exception is BadImageFormatException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.BadImage_Format_Exception;
                }
                else if (Exception is CannotUnloadAppDomainException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Cannot_Unload_AppDomain_Exception;
                }
                else if (Exception is DivideByZeroException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DivideByZero_Exception;
                }
                else if (Exception is DllNotFoundException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DLLNotFound_Exception;
                }
                else if (Exception is DuplicateWaitObjectException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Duplicate_WaitObject_Exception;
                }
                else if (Exception is FormatException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Format_Exception;
                }
                else if (Exception is IndexOutOfRangeException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Index_Out_Of_Range_Exception;
                }
                else if (Exception is InvalidCastException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Invalid_Cast_Exception;
                }
                else if (Exception is InvalidOperationException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Invalid_Operation_Exception;
                }
                else if (Exception is NotFiniteNumberException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Not_Finite_Number_Exception;
                }
                else if (Exception is ObjectDisposedException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Object_Disposed_Exception;
                }
                else if (Exception is OverflowException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Overflow_Exception;
                }
                else if (Exception is DirectoryNotFoundException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Path_Not_Found;
                }
                else if (Exception is DriveNotFoundException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Drive_Not_Found;
                }
                else if (Exception is EndOfStreamException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.End_of_Stream_Reached;
                }
                else if (Exception is FileLoadException) {
                    // These types map to 0, which leaves m_ErrNumber unset, so a later AddNew call
                    // can still supply a number.
                    ExNumber = 0;
                }
                else if (Exception is FileNotFoundException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.File_Not_Found;
                }
                else if (Exception is InternalBufferOverflowException) {
                    ExNumber = 0;
                }
                else if (Exception is InvalidDataException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Invalid_Data;
                }
                else if (Exception is PathTooLongException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.StringTooLong;
                }
                else if (Exception is ConstraintException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_Constraint_Exception;
                }
                else if (Exception is DataException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_Exception;
                }
                else if (Exception is DBConcurrencyException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_DBConcurrency_Exception;
                }
                else if (Exception is DeletedRowInaccessibleException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_DeletedRowInaccessible_Exception;
                }
                else if (Exception is DuplicateNameException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_DuplicateName_Exception;
                }
                else if (Exception is EvaluateException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_Evaluate_Exception;
                }
                else if (Exception is InRowChangingEventException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_InRowChangingEvent_Exception;
                }
                else if (Exception is InvalidConstraintException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_InvalidConstraint_Exception;
                }
                else if (Exception is InvalidExpressionException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_InvalidExpression_Exception;
                }
                else if (Exception is MissingPrimaryKeyException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_MissingPrimaryKey_Exception;
                }
                else if (Exception is NoNullAllowedException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_NoNullAllowed_Exception;
                }
                else if (Exception is RowNotInTableException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_RowNotInTable_Exception;
                }
                else if (Exception is SyntaxErrorException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_Syntax_Exception;
                }
                else if (Exception is SyntaxErrorException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_SyntaxError_Exception;
                }
                else if (Exception is VersionNotFoundException) {
                    ExNumber = (int)MELRADEXException.ExceptionCodes.DS_VersionNotFound_Exception;
                }
                else {
                    //prob a different exception (from a third-party lib) ... just use a generic exception code
                    ExNumber = (int)MELRADEXException.ExceptionCodes.Undefined_Exception;
                }
            }
            else if (Number == int.MinValue) {
                ExNumber = 0;
            }
            else {
                ExNumber = Number;
            }

            // This applies the defaults when severity is still unset after the inherit step above.
            if (EventSeverity == 0) {
                EventSeverity = MELRADEXBase.EventSeverity.Event_Warning;
                EventCategory = MELRADEXBase.EventCategory.Exception;
            }

            // extract error numbers and message from exception
            string ExMsg = MELRADEX_ExceptionMessage(Exception);

            // validate the description parameter. we want to append
            // on the description of the error (if we can find one)
            string Msg;
            // With a blank Desc the text built from the exception is used, and that text is empty
            // when Exception is null.
            if (string.IsNullOrWhiteSpace(Desc)) {
                Msg = ExMsg; // use the description of the error
            }
            else if (!string.IsNullOrWhiteSpace(ExMsg)) {
                // The longer text wins. If it already contains the shorter one, only the longer is
                // kept. Otherwise both are kept, Desc first, on separate lines. For example, Desc
                // "Save" with ExMsg "Save failed: disk" keeps just ExMsg.
                if (ExMsg.Length > Desc.Length) { // always take the longer message
                    if (ExMsg.Contains(Desc))
                        Msg = ExMsg;
                    else
                        Msg = Desc + System.Environment.NewLine + ExMsg;
                }
                else {
                    if (Desc.Contains(ExMsg))
                        Msg = Desc;
                    else
                        Msg = Desc + System.Environment.NewLine + ExMsg;
                }
            }
            else {
                Msg = Desc; // use the description we were given  ... or empty msg
            }

            // translate API error codes
            if (ExNumber < 0) {
                APIError = -ExNumber;
            }
            if (APIError != 0) {
                if (ExNumber == 0)
                    ExNumber = -(APIError & 0xFFFF);
                APIMsg = MELRADEXBase.DecodeAPIError(APIError);
                if (APIMsg.Length > 0) {
                    if (Msg.Length == 0) {
                        Msg = APIMsg;
                    }
                    else if (!Msg.Contains(APIMsg)) {
                        Msg += System.Environment.NewLine + APIMsg;
                    }
                }
            }

            // validate the suffix parameter. we want to append
            // on the suffix only once (if they gave us one)
            if (!string.IsNullOrWhiteSpace(Suffix) && !Msg.Contains(Suffix)) {
                Msg += System.Environment.NewLine + Suffix;
            }

            // clear this error number will just 'stick' ...can't change them from outside this routine
            // we can only append messages
            if ((m_ErrNumber == 0)) {
                m_ErrNumber = ExNumber;
            }

            // always append the exception messages
            if ((!string.IsNullOrWhiteSpace(m_Message))) {
                // The separator depends on how the current message ends. A trailing newline or
                // space takes no separator, a trailing period takes one space, and anything else
                // takes ". ". For example, "Open failed" plus "Disk full" gives "Open failed. Disk
                // full", and "Open failed." plus "Disk full" gives "Open failed. Disk full".
                if ((m_Message.Substring(m_Message.Length - Environment.NewLine.Length)) == Environment.NewLine || (m_Message.Substring(m_Message.Length - 1)) == " ")
                    m_Message += Msg;
                else if ((m_Message.Substring(m_Message.Length - 1)) == ".")
                    m_Message += " " + Msg;
                else
                    m_Message += ". " + Msg;
            }
            else {
                m_Message = Msg;
            }

            // expand it only if the incoming severity is higher
            // (ex. could be super trivial then it's suddenly a real error)
            if (EventSeverity > m_EventSeverity) {
                m_EventSeverity = EventSeverity;
                m_EventCategory = EventCategory;
            }
        }

        /// <summary>
        /// Message describing the current exception.
        /// </summary>
        public override string Message { get { return m_Message; } }

        /// <summary>
        /// Sets the message.
        /// </summary>
        /// <param name="NewMessage">New message</param>
        public void SetMessage(string NewMessage)
        {
            // Null becomes empty so the message string is never null.
            m_Message = (NewMessage == null ? "" : NewMessage);
        }

        /// <summary>
        /// Adds the message to the end of current message.
        /// </summary>
        /// <param name="NewMessage">New message</param>
        public void AddMessage(string NewMessage)
        {
            // Text already contained anywhere in the message, including as a substring, is
            // skipped, so the same text is never added twice.
            if (NewMessage != null && !m_Message.Contains(NewMessage)) {
                if (!string.IsNullOrWhiteSpace(m_Message))
                    m_Message += System.Environment.NewLine;
                m_Message += NewMessage;
            }
        }

        /// <summary>
        /// Adds the message to the start of current message.
        /// </summary>
        /// <param name="NewMessage">New message</param>
        public void AddMessagePrefix(string NewMessage)
        {
            // This uses the same deduplication as AddMessage, but the new text goes in front on
            // its own line.
            if (NewMessage != null && !m_Message.Contains(NewMessage)) {
                if (!string.IsNullOrWhiteSpace(m_Message))
                    m_Message = NewMessage + System.Environment.NewLine + m_Message;
                else
                    m_Message = NewMessage;
            }
        }

        /// <summary>
        /// String representation of frames on the call stack at the time the current exception was thrown.
        /// </summary>
        /// <returns>A string that describes the contents of the call stack.</returns>
        public override string StackTrace { get { return m_StackTrace; } }

        /// <summary>
        /// Sets the stack trace.
        /// </summary>
        /// <param name="NewStackTrace">New stack trace</param>
        public void SetStackTrace(string NewStackTrace)
        {
            // Null is stored as empty so later Contains calls work.
            m_StackTrace = (NewStackTrace == null ? "" : NewStackTrace);
        }

        /// <summary>
        /// Adds the stack trace.
        /// </summary>
        /// <param name="NewStackTrace">New stack trace</param>
        public void AddStackTrace(string NewStackTrace)
        {
            // Trace fragments follow the same rule, so a trace already contained in the current
            // one is skipped.
            if (NewStackTrace != null && !m_StackTrace.Contains(NewStackTrace)) {
                if (!string.IsNullOrWhiteSpace(m_StackTrace))
                    m_StackTrace += System.Environment.NewLine;
                m_StackTrace += NewStackTrace;
            }
        }

        /// <summary>
        /// Gets the exception event severity.
        /// </summary>
        /// <value>The event severity</value>
        public MELRADEXBase.EventSeverity EventSeverity
        {
            get { return m_EventSeverity; }
            set {
                // Zero and negative values are ignored, so the severity cannot be reset to unset.
                if (value > 0)
                    m_EventSeverity = value;
            }
        }

        /// <summary>
        /// Gets the exception event category.
        /// </summary>
        /// <value>The event category</value>
        public MELRADEXBase.EventCategory EventCategory
        {
            get { return m_EventCategory; }
            set {
                // Zero is ignored, so the category cannot be cleared.
                if (value != 0) {
                    m_EventCategory = value;
                }
            }
        }

        /// <summary>
        /// Gets the exception error number if MELRADEX exception or application exception.
        /// </summary>
        /// <value>The exception error number or zero if none</value>
        public int ErrNumber
        {
            get { return m_ErrNumber; }
            set {
                // Zero is ignored. Setting a negative number also appends its decoded text to the
                // message.
                if (value != 0) {
                    m_ErrNumber = value;
                    AddDecodedAPIError();
                }
            }
        }

        /// <summary>
        /// Returns the exception error number as text (mainly for debugging)
        /// </summary>
        public string ErrNumberFormatted
        {
            get {
                string functionReturnValue = "";
                if (m_ErrNumber > 0) {
                    // Numbers above 1000 also get hex, for example 4096 gives "4096 0x1000".
                    // Numbers from 1 to 1000 print as plain decimal.
                    if (m_ErrNumber > 1000) {
                        functionReturnValue = string.Format("{0} 0x{0:x}", m_ErrNumber);
                    }
                    else {
                        functionReturnValue = m_ErrNumber.ToString();
                    }
                }
                else if (m_ErrNumber < 0) {
                    // Negative numbers show their hex two's-complement form, for example -5 gives
                    // "-5 0xfffffffb", followed by the decoded text of the positive code.
                    functionReturnValue = string.Format("{0} 0x{0:x} {1}", m_ErrNumber, MELRADEXBase.DecodeAPIError(-m_ErrNumber));
                }

                return functionReturnValue;
            }
        }

        /// <summary>
        /// Translates exception
        /// </summary>
        /// <param name="Exception">The exception.</param>
        public static string MELRADEX_ExceptionMessage(Exception Exception)
        {
            // The initial capacity only reserves space and does not limit the length of the text.
            var ExMsg = new System.Text.StringBuilder(1024);

            DisplayEx(ExMsg, Exception);

            return ExMsg.ToString();
        }

        /// <summary>
        /// Displays the exception(s).
        /// </summary>
        /// <param name="ExMsg">The exception message.</param>
        /// <param name="Ex">The exception.</param>
        private static void DisplayEx(System.Text.StringBuilder ExMsg, Exception Ex)
        {
            // A null exception contributes nothing, so MELRADEX_ExceptionMessage returns an empty
            // string for null.
            if ((Ex == null)) {
                return;
            }
            // A newline is added only between entries, so the text never starts with a blank line.
            if (ExMsg.Length > 0) {
                ExMsg.Append(Environment.NewLine);
            }

            // An AggregateException lists only its inner exceptions, each on its own line, and its
            // own Message is not written.
            if (Ex is AggregateException) {
                // display the message from all the inner exceptions
                ExMsg.Append("AggregateException: ");
                AggregateException AggEx = (AggregateException)Ex;
                if (AggEx.InnerExceptions != null) {
                    foreach (Exception InnerEx in AggEx.InnerExceptions) {
                        DisplayEx(ExMsg, InnerEx);
                    }
                }
                return;
            }

            // show the exception type (add because won't have details in Message)
            if (!(Ex is MELRADEXException)) { // MELRADEX message will already contain the type
                string ExType = Ex.GetType().ToString();
                if (!Ex.Message.StartsWith(ExType)) {
                    ExMsg.Append(ExType);
                    ExMsg.Append(": ");
                }
            }

            ExMsg.Append(Ex.Message);
            // Data entries follow the message, one per line. A null key or value prints as
            // "Nothing".
            ExMsg.Append(MELRADEX_ExceptionData(Ex));

            // display the inner exception message(s)
            if (Ex.InnerException != null) {
                // Inner exceptions are walked recursively, and each one starts on a new line.
                DisplayEx(ExMsg, Ex.InnerException);
            }
        }

        /// <summary>
        /// Gets the exception data.
        /// </summary>
        /// <param name="ex">The exception.</param>
        public static string MELRADEX_ExceptionData(Exception ex)
        {
            string sDataList = null;

            sDataList = "";
            if (ex.Data != null) {
                foreach (System.Collections.DictionaryEntry de in ex.Data) {
                    string sKey = "Nothing";
                    if (de.Key != null)
                        sKey = de.Key.ToString();
                    string sVal = "Nothing";
                    if (de.Value != null)
                        sVal = de.Value.ToString();
                    sDataList += System.Environment.NewLine + "ExKey=" + sKey + ", ExValue=" + sVal + "  ";
                }
            }

            return sDataList;
        }

        /// <summary>
        /// Clones the MELRADEX exception.
        /// </summary>
        public MELRADEXException Clone()
        {
            // MemberwiseClone copies the fields shallowly. The clone shares the same common object
            // and data, while strings and numbers are copied by value.
            MELRADEXException theClone = (MELRADEXException)this.MemberwiseClone();
            theClone.m_cMELRADEX = this.m_cMELRADEX;
            return theClone;
        }

        /// <summary>
        /// Returns a <see cref="string" /> that represents this instance.
        /// </summary>
        /// <returns>
        /// A <see cref="string" /> that represents this instance.
        /// </returns>
        public override string ToString()
        {
            return ToString(0);
        }

        /// <summary>
        /// Returns a <see cref="string" /> that represents this instance.
        /// </summary>
        /// <param name="Indent">Indent string</param>
        /// <returns>
        /// A <see cref="string" /> that represents this instance.
        /// </returns>
        public string ToString(int Indent)
        {
            string functionReturnValue = null;
            string Msg = null;
            string ErrNums = "";

            // Zero or a negative Indent means no indentation.
            if (Indent > 0)
                Msg = new string(' ', Indent);
            else
                Msg = "";

            if (m_ErrNumber != 0) {
                ErrNums += ", ErrNumber=" + ErrNumberFormatted;
            }
            if (this.AppValue1 != 0) {
                ErrNums += string.Format(", AppValue1={0:n0}", this.AppValue1);
            }
            if (this.AppValue2 != 0) {
                ErrNums += string.Format(", AppValue2={0:n0}", this.AppValue2);
            }

            // The first line holds the severity, category and any nonzero numbers, and the message
            // follows. Every line is indented by Indent spaces; with Indent 2, each line of the
            // message starts with two spaces.
            functionReturnValue = Msg + string.Format("MELRADEXException EventSeverity={0}, EventCategory={1}", m_EventSeverity.ToString(), m_EventCategory.ToString()) + ErrNums + System.Environment.NewLine + Msg + MELRADEX_ExceptionMessage(this).Replace(System.Environment.NewLine, System.Environment.NewLine + Msg);

            // only add trace if log it
            if (m_EventSeverity > MELRADEXBase.EventSeverity.Event_Info && !string.IsNullOrWhiteSpace(m_StackTrace))
                functionReturnValue += System.Environment.NewLine + Msg + m_StackTrace.Replace(Environment.NewLine, System.Environment.NewLine + Msg);

            return functionReturnValue;
        }
        #region "Private Methods"

        /// <summary>
        /// Decodes and adds the API to error message
        /// </summary>
        private void AddDecodedAPIError()
        {
            if (m_ErrNumber < 0) {
                var MsgDecoded = MELRADEXBase.DecodeAPIError(m_ErrNumber);
                if (MsgDecoded.Length > 0 && !m_Message.Contains(MsgDecoded))
                    m_Message += Environment.NewLine + MsgDecoded;
            }
        }
        #endregion
    }
}
