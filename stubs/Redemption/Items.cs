// Stand-in for the items of Redemption's COM library (see Store.cs): plain objects that keep the
// properties set on them. An item joins its folder, and gets found by EntryID, once it is saved.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Redemption
{
    /// <summary>
    /// Saved items of one folder, 1-based.
    /// </summary>
    public class RDOItems : IEnumerable
    {
        private readonly RDOFolder owner;
        private readonly List<RDOMail> list = new List<RDOMail>();

        internal RDOItems(RDOFolder owner)
        {
            this.owner = owner;
        }

        public int Count
        {
            get { return list.Count; }
        }

        [System.Runtime.CompilerServices.IndexerName("ItemAt")]
        public RDOMail this[int index]
        {
            get { return Item(index); }
        }

        public MAPITable MAPITable
        {
            // Each read gives a new, empty MAPITable unrelated to the folder's items, whereas in
            // Redemption the table lists the folder's contents and can be filtered.
            get { return new MAPITable(); }
        }

        public RDOMail Item(object index)
        {
            return list[Convert.ToInt32(index) - 1];
        }

        /// <summary>
        /// Makes an unsaved item of the kind its message class (or rdoItemType) names, or of the folder's
        /// default kind.
        /// </summary>
        public RDOMail Add(object type = null)
        {
            var messageClass = type as string ?? MessageClassOf(type == null ? owner.DefaultItemType : Convert.ToInt32(type));
            var item = RDOMail.Create(messageClass);
            item.Folder = owner;
            return item;
        }

        /// <summary>
        /// Takes the one filter the parts give: "SELECT ... FROM Folder WHERE EntryId = 'id'"; null when no
        /// item has that id.
        /// </summary>
        public RDOMail Find(string filter)
        {
            const string Marker = "WHERE EntryId = '";
            var start = filter.IndexOf(Marker, StringComparison.OrdinalIgnoreCase);
            // Any other filter throws here, whereas Redemption's Find also evaluates SQL-style
            // conditions on other properties.
            if (start < 0 || !filter.EndsWith("'"))
            {
                throw new NotSupportedException("The Outlook stand-in finds items by EntryId only: " + filter);
            }
            var entryId = filter.Substring(start + Marker.Length, filter.Length - start - Marker.Length - 1).Replace("''", "'");
            return list.FirstOrDefault(i => string.Equals(i.EntryID, entryId, StringComparison.OrdinalIgnoreCase));
        }

        public void RemoveMultiple(object entryIds, int flags = 0)
        {
            foreach (string entryId in (IEnumerable)entryIds)
            {
                var item = list.FirstOrDefault(i => i.EntryID == entryId);
                if (item != null)
                {
                    item.Delete();
                }
            }
        }

        public IEnumerator GetEnumerator()
        {
            return list.ToList().GetEnumerator();
        }

        internal List<RDOMail> ToList()
        {
            return list.ToList();
        }

        internal bool Contains(RDOMail item)
        {
            return list.Contains(item);
        }

        internal void Attach(RDOMail item)
        {
            list.Add(item);
        }

        internal void Detach(RDOMail item)
        {
            list.Remove(item);
        }

        private static string MessageClassOf(int itemType)
        {
            switch ((rdoItemType)itemType)
            {
                case rdoItemType.olAppointmentItem:
                    return "IPM.Appointment";
                case rdoItemType.olContactItem:
                    return "IPM.Contact";
                case rdoItemType.olTaskItem:
                    return "IPM.Task";
                case rdoItemType.olJournalItem:
                    return "IPM.Activity";
                case rdoItemType.olNoteItem:
                    return "IPM.StickyNote";
                case rdoItemType.olPostItem:
                    return "IPM.Post";
                case rdoItemType.olDistributionListItem:
                    return "IPM.DistList";
                default:
                    return "IPM.Note";
            }
        }
    }

    public interface IRDOMail
    {
        object this[int propTag] { get; set; }

        string EntryID { get; }

        string Subject { get; set; }

        string Body { get; set; }

        string MessageClass { get; set; }

        object Parent { get; }

        DateTime LastModificationTime { get; }

        bool UnRead { get; set; }

        bool Sent { get; set; }

        int Sensitivity { get; set; }

        string Categories { get; set; }

        RDOAttachments Attachments { get; }

        RDOStore Store { get; }

        void CopyTo(object target);

        void Save();

        void Delete();
    }

    public class RDOMail : IRDOMail
    {
        private static readonly Dictionary<string, int> NamedProperties = new Dictionary<string, int>();
        private readonly Dictionary<int, object> fields = new Dictionary<int, object>();

        internal RDOMail()
        {
            // The EntryID is set when the item is made, so an unsaved item already has one; in
            // MAPI a new message gets its entry ID only when it is first saved.
            EntryID = RDOStore.NewEntryId();
            Attachments = new RDOAttachments();
            DueDate = DateCompleted = ReminderTime = NoDate;
        }

        /// <summary>
        /// Outlook's "no date".
        /// </summary>
        protected static readonly DateTime NoDate = new DateTime(4501, 1, 1);

        /// <summary>
        /// The item's properties by MAPI tag; PR_MESSAGE_FLAGS also backs UnRead and Sent.
        /// </summary>
        [System.Runtime.CompilerServices.IndexerName("Fields")]
        public object this[int propTag]
        {
            get
            {
                object value;
                // The tag dictionary and the named properties are kept apart: setting Subject
                // leaves this[PR_SUBJECT] null and the other way round, whereas in Redemption both
                // read the same MAPI property. Only UnRead and Sent go through the dictionary.
                return fields.TryGetValue(propTag, out value) ? value : null;
            }
            set { fields[propTag] = value; }
        }

        public string EntryID { get; private set; }

        public object Parent
        {
            get { return Folder; }
        }

        public RDOStore Store
        {
            get { return Folder.Store; }
        }

        public DateTime LastModificationTime { get; private set; }

        public bool UnRead
        {
            get { return (Flags & 1) == 0; }
            set { Flags = value ? Flags & ~1 : Flags | 1; }
        }

        public bool Sent
        {
            get { return (Flags & 8) == 0; }
            set { Flags = value ? Flags & ~8 : Flags | 8; }
        }

        public object MAPIOBJECT
        {
            get { return this; }
        }

        public RDOAttachments Attachments { get; private set; }

        public string Subject { get; set; }
        public string Body { get; set; }
        public int BodyFormat { get; set; }
        public string MessageClass { get; set; }
        public int Importance { get; set; }
        public int Sensitivity { get; set; }
        public string Categories { get; set; }
        public int FlagStatus { get; set; }
        public bool ReminderSet { get; set; }
        public DateTime ReminderTime { get; set; }
        public string Companies { get; set; }
        public string Mileage { get; set; }
        public string BillingInformation { get; set; }
        public string To { get; set; }
        public string CC { get; set; }
        public string SenderEmailAddress { get; set; }
        public string ConversationTopic { get; set; }
        public int Duration { get; set; }
        public string Location { get; set; }
        public string RequiredAttendees { get; set; }
        public string OptionalAttendees { get; set; }
        public DateTime DueDate { get; set; }
        public DateTime DateCompleted { get; set; }
        public int Status { get; set; }
        public int PercentComplete { get; set; }
        public string Owner { get; set; }
        public int TotalWork { get; set; }
        public int ActualWork { get; set; }

        internal RDOFolder Folder { get; set; }

        private int Flags
        {
            get { return Convert.ToInt32(this[MAPITags.PR_MESSAGE_FLAGS] ?? 0); }
            set { this[MAPITags.PR_MESSAGE_FLAGS] = value; }
        }

        /// <summary>
        /// Gives each named property (property set GUID and name or id) its own tag, the same every time.
        /// </summary>
        public int GetIDsFromNames(string guid, object nameOrId)
        {
            var key = guid.ToUpperInvariant() + "|" + nameOrId;
            lock (NamedProperties)
            {
                int id;
                if (!NamedProperties.TryGetValue(key, out id))
                {
                    // Ids come from one process-wide counter, 0x8000 upward, whatever the store:
                    // the first new key gets 0x80000000 and the next 0x80010000. In MAPI each
                    // store maps names to ids itself.
                    id = (0x8000 + NamedProperties.Count) << 16;
                    NamedProperties.Add(key, id);
                }
                return id;
            }
        }

        /// <summary>
        /// Into a folder: a saved copy there. Onto an item: its properties, unsaved.
        /// </summary>
        public void CopyTo(object target)
        {
            var folder = target as RDOFolder;
            if (folder != null)
            {
                var copy = Create(MessageClass);
                copy.Folder = folder;
                CopyTo(copy);
                copy.Save();
                return;
            }

            var item = (RDOMail)target;
            foreach (var property in GetType().GetProperties())
            {
                if (property.GetSetMethod() != null && property.GetIndexParameters().Length == 0 && property.DeclaringType.IsInstanceOfType(item))
                {
                    property.SetValue(item, property.GetValue(this));
                }
            }
            foreach (var field in fields)
            {
                item.fields[field.Key] = field.Value;
            }
            foreach (RDOAttachment attachment in Attachments)
            {
                item.Attachments.Add(attachment);
            }
        }

        public RDOMail Move(object destinationFolder)
        {
            if (Folder.Items.Contains(this))
            {
                Folder.Items.Detach(this);
            }
            Folder = (RDOFolder)destinationFolder;
            Save();
            return this;
        }

        public void Save()
        {
            LastModificationTime = DateTime.Now;
            if (!Folder.Items.Contains(this))
            {
                Folder.Items.Attach(this);
                Folder.Store.Register(this);
            }
        }

        public void Delete()
        {
            Folder.Items.Detach(this);
            Folder.Store.Unregister(this);
        }

        /// <summary>
        /// Writes the item to a file in the stand-in's own XML format (not Outlook's .msg); the type
        /// argument is ignored.
        /// </summary>
        public void SaveAs(string path, object type = null)
        {
            var root = new XElement("Item", new XAttribute("MessageClass", MessageClass ?? ""));
            foreach (var property in GetType().GetProperties().Where(p => p.GetSetMethod() != null && p.GetIndexParameters().Length == 0))
            {
                root.Add(Value("Property", property.Name, property.GetValue(this)));
            }
            foreach (var field in fields)
            {
                root.Add(Value("Field", field.Key.ToString(CultureInfo.InvariantCulture), field.Value));
            }
            foreach (RDOAttachment attachment in Attachments)
            {
                root.Add(new XElement("Attachment", attachment.FileName));
            }
            root.Save(path);
        }

        /// <summary>
        /// Reads a file written by SaveAs into an item that belongs to no folder.
        /// </summary>
        internal static RDOMail Load(string path)
        {
            var root = XElement.Load(path);
            var item = Create((string)root.Attribute("MessageClass"));
            foreach (var element in root.Elements())
            {
                var name = (string)element.Attribute("Name");
                if (element.Name == "Property")
                {
                    item.GetType().GetProperty(name).SetValue(item, Parse(element));
                }
                else if (element.Name == "Field")
                {
                    item[int.Parse(name, CultureInfo.InvariantCulture)] = Parse(element);
                }
                else
                {
                    item.Attachments.Add(element.Value);
                }
            }
            return item;
        }

        private static XElement Value(string kind, string name, object value)
        {
            var element = new XElement(kind, new XAttribute("Name", name));
            if (value != null)
            {
                element.Add(new XAttribute("Type", value.GetType().FullName));
                element.Value = value is DateTime ? ((DateTime)value).ToString("o", CultureInfo.InvariantCulture) : Convert.ToString(value, CultureInfo.InvariantCulture);
            }
            return element;
        }

        private static object Parse(XElement element)
        {
            var typeName = (string)element.Attribute("Type");
            if (typeName == null)
            {
                return null;
            }
            var type = typeof(RDOMail).Assembly.GetType(typeName) ?? Type.GetType(typeName);
            if (type.IsEnum)
            {
                return Enum.Parse(type, element.Value);
            }
            if (type == typeof(DateTime))
            {
                return DateTime.Parse(element.Value, CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind);
            }
            return Convert.ChangeType(element.Value, type, CultureInfo.InvariantCulture);
        }

        internal static RDOMail Create(string messageClass)
        {
            RDOMail item;
            if (Is(messageClass, "IPM.Task"))
                item = new RDOTaskItem();
            else if (Is(messageClass, "IPM.Appointment"))
                item = new RDOAppointmentItem();
            else if (Is(messageClass, "IPM.Contact"))
                item = new RDOContactItem();
            else if (Is(messageClass, "IPM.Activity"))
                item = new RDOJournalItem();
            else if (Is(messageClass, "IPM.Post"))
                item = new RDOPostItem();
            else if (Is(messageClass, "IPM.DistList"))
                item = new RDODistListItem();
            else
                item = new RDOMail();
            item.MessageClass = messageClass;
            return item;
        }

        private static bool Is(string messageClass, string baseClass)
        {
            return string.Equals(messageClass, baseClass, StringComparison.OrdinalIgnoreCase)
                || (messageClass ?? "").StartsWith(baseClass + ".", StringComparison.OrdinalIgnoreCase);
        }
    }

    public interface IRDOTaskItem : IRDOMail
    {
        DateTime DueDate { get; set; }

        DateTime DateCompleted { get; set; }

        bool Complete { get; set; }
    }

    public class RDOTaskItem : RDOMail, IRDOTaskItem
    {
        private RDORecurrencePattern pattern;

        public bool Complete { get; set; }

        public bool IsRecurring
        {
            get { return pattern != null; }
        }

        /// <summary>
        /// Makes the item recurring, as Outlook does.
        /// </summary>
        public RDORecurrencePattern GetRecurrencePattern()
        {
            return pattern ?? (pattern = new RDORecurrencePattern());
        }
    }

    public class RDOAppointmentItem : RDOMail
    {
        private RDORecurrencePattern pattern;

        public bool IsRecurring
        {
            get { return pattern != null; }
        }

        public RDORecurrencePattern GetRecurrencePattern()
        {
            return pattern ?? (pattern = new RDORecurrencePattern());
        }
    }

    public class RDOContactItem : RDOMail
    {
        public string FirstName { get; set; }
        public string LastName { get; set; }
        public string CompanyName { get; set; }
        public string JobTitle { get; set; }
        public string WebPage { get; set; }
        public string IMAddress { get; set; }
        public string Department { get; set; }
        public string OfficeLocation { get; set; }
        public string Profession { get; set; }
        public string ManagerName { get; set; }
        public string AssistantName { get; set; }
        public string NickName { get; set; }
        public string Title { get; set; }
        public string Suffix { get; set; }
        public string Spouse { get; set; }
        public string AssistantTelephoneNumber { get; set; }
        public string BusinessTelephoneNumber { get; set; }
        public string Business2TelephoneNumber { get; set; }
        public string BusinessFaxNumber { get; set; }
        public string CallbackTelephoneNumber { get; set; }
        public string CarTelephoneNumber { get; set; }
        public string CompanyMainTelephoneNumber { get; set; }
        public string HomeTelephoneNumber { get; set; }
        public string Home2TelephoneNumber { get; set; }
        public string HomeFaxNumber { get; set; }
        public string ISDNNumber { get; set; }
        public string MobileTelephoneNumber { get; set; }
        public string OtherTelephoneNumber { get; set; }
        public string OtherFaxNumber { get; set; }
        public string PagerNumber { get; set; }
        public string PrimaryTelephoneNumber { get; set; }
        public string RadioTelephoneNumber { get; set; }
        public string TelexNumber { get; set; }
        public string TTYTDDTelephoneNumber { get; set; }
        public string InternetFreeBusyAddress { get; set; }
        public string Email1Address { get; set; }
        public string Email2Address { get; set; }
        public string Email3Address { get; set; }
        public string BusinessAddress { get; set; }
        public string HomeAddress { get; set; }
        public string OtherAddress { get; set; }
        public DateTime Birthday { get; set; }
        public DateTime Anniversary { get; set; }
    }

    public class RDOJournalItem : RDOMail
    {
    }

    public class RDOPostItem : RDOMail
    {
    }

    public class RDODistListItem : RDOMail
    {
        public RDODistListItem()
        {
            Members = new List<RDOAddressEntry>();
        }

        public List<RDOAddressEntry> Members { get; private set; }

        public int MemberCount
        {
            get { return Members.Count; }
        }
    }

    public class RDOAddressEntry
    {
        public string Name { get; set; }

        public object MAPIOBJECT
        {
            get { return this; }
        }
    }

    public interface IRDOAttachments : IEnumerable
    {
        int Count { get; }

        RDOAttachment Item(object index);

        RDOAttachment Add(object source);
    }

    /// <summary>
    /// 1-based.
    /// </summary>
    public class RDOAttachments : IRDOAttachments
    {
        private readonly List<RDOAttachment> list = new List<RDOAttachment>();

        public int Count
        {
            get { return list.Count; }
        }

        public RDOAttachment Item(object index)
        {
            return list[Convert.ToInt32(index) - 1];
        }

        /// <summary>
        /// From a file path, an item or another attachment.
        /// </summary>
        public RDOAttachment Add(object source)
        {
            var attachment = new RDOAttachment();
            var other = source as RDOAttachment;
            var item = source as RDOMail;
            // Only a file name is kept. A file's contents are not read, and an item is not
            // embedded; its Subject stands as the name. Redemption stores the file data or the
            // embedded message.
            attachment.FileName = other != null ? other.FileName : item != null ? item.Subject : Path.GetFileName(Convert.ToString(source));
            list.Add(attachment);
            return attachment;
        }

        public IEnumerator GetEnumerator()
        {
            return list.ToList().GetEnumerator();
        }
    }

    public interface IRDOAttachment
    {
        string FileName { get; set; }

        int Position { get; set; }
    }

    public class RDOAttachment : IRDOAttachment
    {
        public string FileName { get; set; }

        public int Position { get; set; }
    }

    public class RDORecurrencePattern
    {
        public RDORecurrencePattern()
        {
            Exceptions = new RDOExceptions();
        }

        public rdoRecurrenceType RecurrenceType { get; set; }
        public int DayOfMonth { get; set; }
        public int DayOfWeekMask { get; set; }
        public int Duration { get; set; }
        public int Instance { get; set; }
        public int Interval { get; set; }
        public int MonthOfYear { get; set; }
        public int Occurrences { get; set; }
        public bool NoEndDate { get; set; }
        public bool REgenerate { get; set; }
        public string Description { get; set; }
        public DateTime StartTime { get; set; }
        public DateTime EndTime { get; set; }
        public DateTime PatternStartDate { get; set; }
        public DateTime PatternEndDate { get; set; }
        public RDOExceptions Exceptions { get; private set; }
    }

    public class RDOExceptions
    {
        public int Count { get; set; }
    }
}
