using System;
using System.Collections.Generic;
using ValvoVex.DMZ.Application.Contracts.Packages;
using ValvoVex.DMZ.Application.Contracts.Users;

namespace ValvoVex.DMZ.ClassLib
{
    /// <summary>A package (secure message) as one user's mailbox holds it.</summary>
    public class SILMsgInfo
    {
        public int? Id { get; set; }
        public string Subject { get; set; }
        public string Body { get; set; }
        public UserDto From { get; set; }
        public DateTime TimeStamp { get; set; }
        public List<SILMsgRecipient> Recipients { get; set; } = new List<SILMsgRecipient>();
        public string RecipientsString { get; set; }
        public List<SILFile> Attachments { get; set; } = new List<SILFile>();
        public int MaxDownloads { get; set; }
        public int ExpireAfter { get; set; }
        public bool DeliveryReceipts { get; set; }
        public bool IsSecureBody { get; set; }
        public bool IsNew { get; set; }
        public bool Recalled { get; set; }
        public string ParentId { get; set; }
        public string MailboxId { get; set; }
        public NoReplyEnum NoReply { get; set; }
        public PackageClassificationType PackageClassificationType { get; set; }
    }

    /// <summary>One recipient of a package.</summary>
    public abstract class SILMsgRecipient
    {
        public string ID { get; set; }
        public string Name { get; set; }
        public MsgRecipientRole Role { get; set; }
    }

    public class SILUserMsgRecipient : SILMsgRecipient { }

    public class SILUnregMsgRecipient : SILMsgRecipient { }

    public class SILGroupMsgRecipient : SILMsgRecipient { }

    /// <summary>A package body with markup made safe (XHTMLClean) unless it is plain text already.</summary>
    public partial class CleanedMessage
    {
        public CleanedMessage(string text, bool clean)
        {
            Original = text ?? string.Empty;
            Text = clean ? SILUtility.XHTMLClean(Original, true) : Original;
        }

        public string Original { get; }

        public string Text { get; }

        /// <summary>The cleaned text, as the notification and the package store it.</summary>
        public string Value => Text;

        /// <summary>Whether the text holds only characters an XML reply can carry (the cleaned text is then safe to send on).</summary>
        public bool IsSafe
        {
            get
            {
                try
                {
                    System.Xml.XmlConvert.VerifyXmlChars(Original);
                    return true;
                }
                catch (System.Xml.XmlException)
                {
                    return false;
                }
            }
        }

        public override string ToString() => Text;
    }
}
