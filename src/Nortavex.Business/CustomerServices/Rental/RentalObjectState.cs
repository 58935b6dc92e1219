/*
 * Gives typed access to a rental object's state record, whose values live in the inherited
 * Properties collection under column-style keys. OnCreate attaches the state enum as the list of
 * choices for the type property and fills in defaults for a record whose ID is 0.
 */
using System;
using OblaTec.BusinessSuite;

namespace Nortavex.Business.CustomerServices.Rental
{
    public class RentalObjectState : BusinessSuiteBase
    {

        #region Properties

        public RentalObjectStateType StateType
        {
            // The stored value is read as an int and narrowed through byte before becoming the
            // enum. The setter widens it back the same way, so the enum round-trips as its byte
            // value.
            get { return (RentalObjectStateType)((byte)Properties["RentalObjectState_Type"].ValueAsInt32); }
            set { Properties["RentalObjectState_Type"].Value = (int)(byte)value; }
        }

        public DateTime StateDate
        {
            get { return Properties["RentalObjectState_Date"].ValueAsDateTime; }
            set { Properties["RentalObjectState_Date"].Value = value; }
        }

        public Int64? RentalNoteId
        {
            // The rental note ID is kept in the SalesDocument_ID column and is nullable.
            get { return Properties["RentalObjectState_SalesDocument_ID"].ValueAsInt64; }
            set { Properties["RentalObjectState_SalesDocument_ID"].Value = value; }

        }

        #endregion Properties

        #region Methods

        protected override void OnCreate()
        {
            base.OnCreate();
            Properties["RentalObjectState_Type"].SetListItemsFromEnum(typeof(RentalObjectStateType));

            // Defaults are set only when ID is 0. Records with a nonzero ID keep their stored type
            // and date.
            if (ID == 0)
            {
                StateType = RentalObjectStateType.CheckUp;
                StateDate = DateTime.Now;
            }
        }

        #endregion Methods
    }
}
