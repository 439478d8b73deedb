/*
 * Holds an error as a serializable data contract and rebuilds a MELRADEXException from it.
 * Constructors fill the fields from a MELRADEXException, from any System.Exception after wrapping
 * it in one, or from explicit values. CreateMELRADEXException reverses the copy and folds
 * InnerExceptionText into the message. ToString renders the fields as indented trace text, and the
 * static MELRADEX_ExceptionDetailsMessage flattens a WCF ExceptionDetail chain into one message
 * per line.
 */
namespace ZendaTec;

using System;
using System.Runtime.Serialization;
using System.ServiceModel;
using System.Text;
using LandaRia;
using SPIStdBaseWLib;
using ElvaVo;

[DataContract]
public class MELRADEXExceptionData
{
    public MELRADEXExceptionData()
    {
    }

    /// <summary>
    /// Copies every field from the exception; the inner exception is kept only as text from
    /// MELRADEX_ExceptionMessage, so the data holds only strings and numbers.
    /// </summary>
    public MELRADEXExceptionData(MELRADEXException MELRADEXEx)
    {
        this.ErrNumber = MELRADEXEx.ErrNumber;
        this.Message = MELRADEXEx.Message;
        this.StackTrace = MELRADEXEx.StackTrace;
        this.EventSeverity = MELRADEXEx.EventSeverity;
        this.EventCategory = MELRADEXEx.EventCategory;
        this.AppValue1 = MELRADEXEx.AppValue1;
        this.AppValue2 = MELRADEXEx.AppValue2;
        if (MELRADEXEx.InnerException != null)
        {
            this.InnerExceptionText = MELRADEXException.MELRADEX_ExceptionMessage(MELRADEXEx.InnerException);
        }
    }

    public MELRADEXExceptionData(System.Exception ex)
    {
        // A plain exception is first wrapped with error number 0, severity Error and category
        // CodeDefect, and the fields are then read from the wrapper as in the constructor above.
        var MELRADEXEx = new MELRADEXException(null, ex, 0, "", MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.CodeDefect, "");
        this.ErrNumber = MELRADEXEx.ErrNumber;
        this.Message = MELRADEXEx.Message;
        this.StackTrace = MELRADEXEx.StackTrace;
        this.EventSeverity = MELRADEXEx.EventSeverity;
        this.EventCategory = MELRADEXEx.EventCategory;
        this.AppValue1 = MELRADEXEx.AppValue1;
        this.AppValue2 = MELRADEXEx.AppValue2;
        if (MELRADEXEx.InnerException != null)
        {
            this.InnerExceptionText = MELRADEXException.MELRADEX_ExceptionMessage(MELRADEXEx.InnerException);
        }
    }

    public MELRADEXExceptionData(MELRADEXBase cMELRADEX, System.Exception ex)
    {
        // Same as the previous constructor, except that the wrapper is built with the given
        // MELRADEXBase instance.
        var MELRADEXEx = new MELRADEXException(cMELRADEX, ex, 0, "", MELRADEXBase.EventSeverity.Error, MELRADEXBase.EventCategory.CodeDefect, "");
        this.ErrNumber = MELRADEXEx.ErrNumber;
        this.Message = MELRADEXEx.Message;
        this.StackTrace = MELRADEXEx.StackTrace;
        this.EventSeverity = MELRADEXEx.EventSeverity;
        this.EventCategory = MELRADEXEx.EventCategory;
        this.AppValue1 = MELRADEXEx.AppValue1;
        this.AppValue2 = MELRADEXEx.AppValue2;
        if (MELRADEXEx.InnerException != null)
        {
            this.InnerExceptionText = MELRADEXException.MELRADEX_ExceptionMessage(MELRADEXEx.InnerException);
        }
    }

    public MELRADEXExceptionData(int ErrNumber, string Message, MELRADEXBase.EventSeverity EventSeverity,
        MELRADEXBase.EventCategory EventCategory)
    {
        this.ErrNumber = ErrNumber;
        this.Message = Message;
        this.EventSeverity = EventSeverity;
        this.EventCategory = EventCategory;
        // With no exception to read, the stack trace comes from MELRADEXBase.StackTrace, and
        // InnerExceptionText and both AppValues keep their defaults.
        this.StackTrace = MELRADEXBase.StackTrace(false, 1);
    }

    [DataMember(Order = 1)] public int ErrNumber { get; set; }

    [DataMember(Order = 2)] public string Message { get; set; }

    [DataMember(Order = 3)] public string StackTrace { get; set; }

    [DataMember(Order = 4)] public MELRADEXBase.EventSeverity EventSeverity { get; set; }

    [DataMember(Order = 5)] public MELRADEXBase.EventCategory EventCategory { get; set; }

    [DataMember(Order = 6)] public string InnerExceptionText { get; set; }

    [DataMember(Order = 7)] public short AppValue1 { get; set; }

    [DataMember(Order = 8)] public short AppValue2 { get; set; }


    public override string ToString()
    {
        return this.ToString(0);
    }

    public string ToString(int Indent)
    {
        var TraceStr = default(string);
        var IndentStr = "";
        if (Indent > 0)
        {
            IndentStr = new string(' ', Indent);
        }

        var ErrNumText = "";
        // Positive numbers print as they are and zero prints nothing. Negative numbers are treated
        // as negated DLL errors: ErrNumber -5 prints DLLErrNumber=5 0x5 followed by the
        // SPIBaseW.DecodeAPIError text for 5.
        if (this.ErrNumber > 0)
        {
            ErrNumText = ", ErrNumber=" + this.ErrNumber;
        }
        else if (this.ErrNumber < 0)
        {
            ErrNumText = $", DLLErrNumber={0 - this.ErrNumber} 0x{0 - this.ErrNumber:x} {SPIBaseW.DecodeAPIError(0 - this.ErrNumber)}";
        }

        if (this.AppValue1 != 0)
        {
            ErrNumText += string.Format(", AppValue1={0:n0}", this.AppValue1);
        }

        if (this.AppValue2 != 0)
        {
            ErrNumText += string.Format(", AppValue2={0:n0}", this.AppValue2);
        }

        TraceStr = string.Format(IndentStr + "MELRADEXExceptionData EventSeverity={0}, EventCategory={1}",
                       this.EventSeverity.ToString(), this.EventCategory.ToString()) + ErrNumText + System.Environment.NewLine +
                   IndentStr + "Message=" + this.Message;
        // The stack trace is included only for severities ordered above Warning.
        if (this.EventSeverity > MELRADEXBase.EventSeverity.Warning)
        {
            TraceStr = TraceStr + System.Environment.NewLine + IndentStr +
                       string.Format("StackTrace={0}", this.StackTrace);
        }

        if ((this.InnerExceptionText ?? "").Length > 0)
        {
            // Each line of the inner exception text gets the same indent, by inserting IndentStr
            // after every newline.
            TraceStr = TraceStr + System.Environment.NewLine + IndentStr +
                       this.InnerExceptionText.Replace(System.Environment.NewLine,
                                                   System.Environment.NewLine + IndentStr);
        }

        return TraceStr;
    }

    public static string MELRADEX_ExceptionDetailsMessage(ExceptionDetail ExceptionDet)
    {
        var sb = new StringBuilder(512);
        // Walks the InnerException chain outermost first, one line per level; a null argument
        // returns an empty string.
        for (var xDetail = ExceptionDet;
             xDetail != null;
             xDetail = xDetail.InnerException)
        {
            if (sb.Length > 0)
            {
                sb.Append(System.Environment.NewLine);
            }

            // The type name is prefixed unless it is a MELRADEXException or the message already
            // starts with it, avoiding a repeated name.
            if (!xDetail.Type.EndsWith("MELRADEXException") && !xDetail.Message.StartsWith(xDetail.Type))
            {
                sb.Append(xDetail.Type);
                sb.Append(": ");
            }

            // For Type System.IO.IOException with Message "Disk full", the line reads
            // "System.IO.IOException: Disk full".
            sb.Append(xDetail.Message);
        }

        return sb.ToString();
    }

    public MELRADEXException CreateMELRADEXException(MELRADEXBase cMELRADEX)
    {
        var TraceMessage = this.Message;
        if ((this.InnerExceptionText ?? "").Length > 0)
        {
            // The inner exception text survives only by being appended to the message on a new
            // line.
            TraceMessage = TraceMessage + System.Environment.NewLine + this.InnerExceptionText;
        }

        return new MELRADEXException(cMELRADEX, this.EventSeverity, this.EventCategory, TraceMessage, this.ErrNumber, this.StackTrace, false, null)
        {
            AppValue1 = this.AppValue1,
            AppValue2 = this.AppValue2
        };
    }

    public MELRADEXExceptionData Clone()
    {
        // A shallow copy is enough here, because every member is a value type or an immutable
        // string.
        return (MELRADEXExceptionData)this.MemberwiseClone();
    }
}
