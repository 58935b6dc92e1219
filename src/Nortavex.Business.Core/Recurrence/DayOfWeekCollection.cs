/*
 * Holds a set of distinct days of the week and converts it to and from a one-byte bit mask, with
 * Monday in the lowest bit and Sunday in the seventh. The days are kept in DayOfWeek enum order,
 * so Sunday comes first. The byte constructor and ToPrimeDataValue share the two private mapping
 * methods, so a mask survives a round trip. Indexing, removal by position and enumeration all
 * follow the sorted order.
 */
using System;
using System.Collections;
using System.Collections.Generic;

namespace Nortavex.Business.Recurrence
{
    public sealed class DayOfWeekCollection : IEnumerable<DayOfWeek>
    {
        /// <summary>
        /// Keyed by the day itself, so the list stays sorted by enum value and a day can appear
        /// only once.
        /// </summary>
        private SortedList<DayOfWeek, DayOfWeek> items = new SortedList<DayOfWeek, DayOfWeek>();

        public DayOfWeekCollection()
        { }

        public DayOfWeekCollection(byte PrimeDataValue)
        {
            // Only bits 0 to 6 are read, so the top bit of the byte is ignored; for example 0x41
            // yields Monday and Sunday.
            for (byte i = 1; i < 8; i++)
            {
                if ((PrimeDataValue & (1 << i - 1)) != 0)
                {
                    Add(GetDayByBitOrderNumber(i));
                }
            }
        }

        public DayOfWeekCollection(IEnumerable<DayOfWeek> daysOfWeek)
        {
            // Calls SortedList.Add directly, so a repeated day throws ArgumentException here,
            // whereas Add and AddRange skip repeats.
            foreach (DayOfWeek day in daysOfWeek)
                this.items.Add(day, day);
        }

        public byte ToPrimeDataValue()
        {
            byte retVal = 0;
            foreach (DayOfWeek d in items.Values)
            {
                // Monday sets 1, Saturday sets 32 and Sunday sets 64; an empty collection returns
                // 0.
                retVal = (byte)(retVal | (1 << GetBitOrderNumberByDay(d) - 1));
            }
            return retVal;
        }

        /// <summary>
        /// Maps Monday to 1 through Saturday to 6 and moves Sunday from 0 to 7, giving bit numbers
        /// 1 to 7.
        /// </summary>
        private byte GetBitOrderNumberByDay(DayOfWeek day)
        {
            if (day == DayOfWeek.Sunday)
            {
                return (byte)7;
            }
            else
            {
                return (byte)day;
            }
        }

        private DayOfWeek GetDayByBitOrderNumber(byte bitNumber)
        {
            if (bitNumber == 7)
            {
                return DayOfWeek.Sunday;
            }
            else
            {
                return (DayOfWeek)bitNumber;
            }
        }

        internal string ToString(string separator)
        {
            if (this.Count == 0)
                return string.Empty;
            string[] strings = new string[this.Count];
            // Reads by sorted position, so a collection holding Monday and Sunday formats as
            // "Sunday,Monday".
            for (int i = 0; i < this.Count; i++)
                strings[i] = this[i].ToString();
            return string.Join(separator, strings);
        }

        public override string ToString()
        {
            return this.ToString(",");
        }

        public void Add(DayOfWeek DayOfWeek)
        {
            if (!this.items.ContainsKey(DayOfWeek))
                this.items.Add(DayOfWeek, DayOfWeek);
        }

        public void AddRange(IEnumerable<DayOfWeek> DaysOfWeek)
        {
            foreach (DayOfWeek DayOfWeek in DaysOfWeek)
                this.Add(DayOfWeek);
        }

        public void Clear()
        {
            if (this.Count > 0)
                this.items.Clear();
        }

        public bool Remove(DayOfWeek DayOfWeek)
        {
            return this.items.Remove(DayOfWeek);
        }
        
        /// <summary>
        /// Index is a position in the sorted order, not a DayOfWeek value.
        /// </summary>
        public void RemoveAt(int Index)
        {
            if (Index < 0 || Index >= this.Count)
                throw new ArgumentOutOfRangeException("index", "index is out of range.");

            this.items.RemoveAt(Index);
        }

        public DayOfWeek this[int index]
        {
            get { return this.items.Values[index]; }
        }

        public int Count
        {
            get { return this.items.Count; }
        }

        public IEnumerator<DayOfWeek> GetEnumerator()
        {
            return this.items.Values.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return this.GetEnumerator();
        }
    }
}
