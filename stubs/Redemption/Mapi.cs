// Stand-in for the constants, MAPI tables, restrictions and MAPIUtils of Redemption's COM library
// (see Store.cs). Restrictions only hold what they are given: the stand-in does no MAPI filtering.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace Redemption
{
    public enum rdoDefaultFolders
    {
        olFolderDeletedItems = 3,
        olFolderSentMail = 5,
        olFolderInbox = 6,
        olFolderCalendar = 9,
        olFolderContacts = 10,
        olFolderJournal = 11,
        olFolderNotes = 12,
        olFolderTasks = 13
    }

    public enum rdoItemType
    {
        olMailItem = 0,
        olAppointmentItem = 1,
        olContactItem = 2,
        olTaskItem = 3,
        olJournalItem = 4,
        olNoteItem = 5,
        olPostItem = 6,
        olDistributionListItem = 7
    }

    public enum TxStoreKind
    {
        skPstUnicode,
        skIMAP4,
        skHotmail,
        skEAS
    }

    public enum rdoRecurrenceType
    {
        olRecursDaily = 0,
        olRecursWeekly = 1,
        olRecursMonthly = 2,
        olRecursMonthNth = 3,
        olRecursYearly = 5,
        olRecursYearNth = 6
    }

    public enum RestrictionKind
    {
        RES_AND = 0,
        RES_OR = 1,
        RES_NOT = 2,
        RES_CONTENT = 3,
        RES_PROPERTY = 4,
        RES_EXIST = 8
    }

    public enum ContentFuzzyLevel
    {
        FL_SUBSTRING = 1,
        FL_IGNORECASE = 0x10000,
        FL_IGNORENONSPACE = 0x20000
    }

    public enum PropsRelop
    {
        RELOP_LE = 1,
        RELOP_GE = 3,
        RELOP_EQ = 4
    }

    /// <summary>
    /// MAPI property tags.
    /// </summary>
    public static class MAPITags
    {
        public const int PR_SUBJECT = 0x0037001F;
        public const int PR_CLIENT_SUBMIT_TIME = 0x00390040;
        public const int PR_SENDER_EMAIL_ADDRESS = 0x0C1F001F;
        public const int PR_DISPLAY_CC = 0x0E03001F;
        public const int PR_DISPLAY_TO = 0x0E04001F;
        public const int PR_MESSAGE_DELIVERY_TIME = 0x0E060040;
        public const int PR_MESSAGE_FLAGS = 0x0E070003;
        public const int PR_CALLBACK_TELEPHONE_NUMBER = 0x3A02001F;
        public const int PR_GIVEN_NAME = 0x3A06001F;
        public const int PR_BUSINESS_TELEPHONE_NUMBER = 0x3A08001F;
        public const int PR_HOME_TELEPHONE_NUMBER = 0x3A09001F;
        public const int PR_SURNAME = 0x3A11001F;
        public const int PR_COMPANY_NAME = 0x3A16001F;
        public const int PR_PRIMARY_TELEPHONE_NUMBER = 0x3A1A001F;
        public const int PR_BUSINESS2_TELEPHONE_NUMBER = 0x3A1B001F;
        public const int PR_CELLULAR_TELEPHONE_NUMBER = 0x3A1C001F;
        public const int PR_RADIO_TELEPHONE_NUMBER = 0x3A1D001F;
        public const int PR_CAR_TELEPHONE_NUMBER = 0x3A1E001F;
        public const int PR_OTHER_TELEPHONE_NUMBER = 0x3A1F001F;
        public const int PR_BEEPER_TELEPHONE_NUMBER = 0x3A21001F;
        public const int PR_PRIMARY_FAX_NUMBER = 0x3A23001F;
        public const int PR_BUSINESS_FAX_NUMBER = 0x3A24001F;
        public const int PR_HOME_FAX_NUMBER = 0x3A25001F;
        public const int PR_TELEX_NUMBER = 0x3A2C001F;
        public const int PR_ISDN_NUMBER = 0x3A2D001F;
        public const int PR_ASSISTANT_TELEPHONE_NUMBER = 0x3A2E001F;
        public const int PR_HOME2_TELEPHONE_NUMBER = 0x3A2F001F;
        public const int PR_TTYTDD_PHONE_NUMBER = 0x3A4B001F;
        public const int PR_COMPANY_MAIN_PHONE_NUMBER = 0x3A57001F;
    }

    public class MAPITable
    {
        public MAPITable()
        {
            Filter = new TableFilter();
        }

        public TableFilter Filter { get; private set; }
    }

    public class TableFilter
    {
        public object Restriction { get; private set; }

        public object SetKind(RestrictionKind kind)
        {
            return Restriction = Restrictions.Make(kind);
        }

        public void Restrict()
        {
            // Always throws, whereas Redemption's Restrict applies the restriction to the table's
            // rows.
            throw new NotSupportedException("The Outlook stand-in does not filter MAPI tables");
        }
    }

    internal static class Restrictions
    {
        public static object Make(RestrictionKind kind)
        {
            switch (kind)
            {
                case RestrictionKind.RES_AND:
                    return new RestrictionAnd();
                case RestrictionKind.RES_OR:
                    return new RestrictionOr();
                case RestrictionKind.RES_NOT:
                    return new RestrictionNot();
                case RestrictionKind.RES_CONTENT:
                    return new RestrictionContent();
                case RestrictionKind.RES_PROPERTY:
                    return new RestrictionProperty();
                case RestrictionKind.RES_EXIST:
                    return new RestrictionExist();
                default:
                    // MAPI's other restriction kinds, such as RES_BITMASK or RES_SIZE, are not
                    // made here and throw.
                    throw new NotSupportedException("Restriction kind " + kind);
            }
        }
    }

    public class RestrictionAnd
    {
        public RestrictionAnd()
        {
            Items = new List<object>();
        }

        public List<object> Items { get; private set; }

        public object Add(RestrictionKind kind)
        {
            var restriction = Restrictions.Make(kind);
            Items.Add(restriction);
            return restriction;
        }
    }

    public class RestrictionOr : RestrictionAnd
    {
    }

    public class RestrictionNot
    {
        public object Restriction { get; private set; }

        public object SetKind(RestrictionKind kind)
        {
            return Restriction = Restrictions.Make(kind);
        }
    }

    public class RestrictionContent
    {
        public ContentFuzzyLevel ulFuzzyLevel { get; set; }
        public int ulPropTag { get; set; }
        public object lpProp { get; set; }
    }

    public class RestrictionProperty
    {
        public PropsRelop relop { get; set; }
        public int ulPropTag { get; set; }
        public object lpProp { get; set; }
    }

    public class RestrictionExist
    {
        public int ulPropTag { get; set; }
    }

    [Guid("4A5E947E-C407-4DCC-A0B5-5658E457153B")]
    public class MAPIUtils
    {
        /// <summary>
        /// Sets one property on an item's MAPIOBJECT, saving the item when asked.
        /// </summary>
        public void HrSetOneProp(object mapiObject, int propTag, object value, bool save)
        {
            var item = (RDOMail)mapiObject;
            item[propTag] = value;
            if (save)
            {
                item.Save();
            }
        }

        /// <summary>
        /// Does nothing in this stub, whereas Redemption's Cleanup releases the MAPI resources the
        /// object holds.
        /// </summary>
        public void Cleanup()
        {
        }
    }
}
