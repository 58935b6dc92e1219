/*
 * Turns a set of value changes over time into one aggregate per fixed step. Intervals go into a
 * StepFunction as a pair of deltas, the value at the start and its negation at the end. After
 * Sort, a cursor walks the deltas and keeps a running sum, so Value is the level in force between
 * the last consumed change and the next one. Aggregate cuts [start, end) into steps and splits
 * each step at the change points inside it. It runs a Calculation for each piece and folds the
 * pieces of a step with an Aggregation into a single value.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business
{
    public sealed class IntervalUtility
    {
        /// <summary>
        /// The changes must already be sorted. Steps are taken while their start is before end, so
        /// the last step may run past end. For example, start 00:00, end 05:00 and step 2h give
        /// three values, for [00:00,02:00), [02:00,04:00) and [04:00,06:00).
        /// </summary>
        public static IList<V> Aggregate<T, V>(DateTime start, DateTime end, TimeSpan step, StepFunction<T> changes, Aggregation<V> aggregation, Calculation<T, V> calculation)
            where T : struct, IComparable<T>
            where V : struct
        {
            // Skipping changes dated before start still adds their deltas through MoveNext, so
            // Value holds the level in force at start.
            while (changes.HasNext && changes.NextDate < start)
            {
                changes.MoveNext();
            }
            List<V> values = new List<V>();
            for (; start < end; start = start.Add(step))
            {
                List<V> columnValues = new List<V>();
                DateTime t1 = start;
                DateTime t2 = start.Add(step);
                // Using <= means a change exactly at the step's end is consumed in this step,
                // which brings t1 up to the end so the tail segment below is skipped. Value is
                // read before MoveNext, which gives the level that held over [t1, t2).
                while (changes.HasNext && changes.NextDate <= start.Add(step))
                {
                    t2 = changes.NextDate;
                    columnValues.Add(calculation(t1, t2, changes.Value));
                    t1 = t2;
                    changes.MoveNext();
                }
                // This is the last piece of the step, at the level left after the last change in
                // it. When no change falls inside the step, it is the only piece and covers the
                // whole step.
                if (t1 < start.Add(step))
                {
                    t2 = start.Add(step);
                    columnValues.Add(calculation(t1, t2, changes.Value));
                }
                values.Add(aggregation(columnValues));
            }
            return values;
        }
        public class StepFunctionDouble : StepFunction<double>
        {
            protected override double NegateValue(double x)
            {
                return -x;
            }
            protected override double AddValues(double x, double y)
            {
                return x + y;
            }
        }
        public class StepFunctionInt32 : StepFunction<int>
        {
            protected override int NegateValue(int x)
            {
                return -x;
            }
            protected override int AddValues(int x, int y)
            {
                return x + y;
            }
        }
        /// <summary>
        /// Add keeps entries in arrival order, so Sort must run before HasNext, MoveNext or the
        /// date properties are used. Before the first MoveNext, Value is default(T).
        /// </summary>
        public abstract class StepFunction<T> where T : struct, IComparable<T>
        {
            public StepFunction()
            {
                m_NextIndex = 0;
                m_runningValue = default(T);
                m_Values = new List<Tuple<DateTime, T>>();
            }
            protected abstract T NegateValue(T x);
            protected abstract T AddValues(T x, T y);
            private List<Tuple<DateTime, T>> m_Values;
            private int m_NextIndex;
            private T m_runningValue;
            public bool HasNext
            {
                get { return m_NextIndex < m_Values.Count; }
            }
            public void MoveNext()
            {
                // The first entry replaces the running value instead of being added to it. Since
                // the running value starts at default(T), the result is the same for the numeric
                // subclasses.
                if (m_NextIndex == 0)
                {
                    m_runningValue = m_Values[m_NextIndex].Item2;
                }
                else
                {
                    m_runningValue = AddValues(m_runningValue, m_Values[m_NextIndex].Item2);
                }
                ++m_NextIndex;
            }
            /// <summary>
            /// Throws once HasNext is false. Date throws the same way before the first MoveNext.
            /// </summary>
            public DateTime NextDate
            {
                get { return m_Values[m_NextIndex].Item1; }
            }
            public DateTime Date
            {
                get { return m_Values[m_NextIndex - 1].Item1; }
            }
            public T Value
            {
                get { return m_runningValue; }
            }
            public void Add(Interval<T> interval)
            {
                m_Values.Add(new Tuple<DateTime, T>(interval.Start, interval.Value));
                m_Values.Add(new Tuple<DateTime, T>(interval.End, NegateValue(interval.Value)));
            }
            public void Add(DateTime start, DateTime end, T value)
            {
                m_Values.Add(new Tuple<DateTime, T>(start, value));
                m_Values.Add(new Tuple<DateTime, T>(end, NegateValue(value)));
            }
            public void Sort()
            {
                // Ties on date are ordered by delta, lowest first, so at one instant a closing
                // negative delta is applied before an opening positive one. With value 1 on
                // [8:00,12:00) and [12:00,16:00), the level at 12:00 goes 1, 0, 1 rather than 1,
                // 2, 1.
                m_Values.Sort((a, b) =>
                {
                    int result = a.Item1.CompareTo(b.Item1);
                    if (result == 0)
                    {
                        result = a.Item2.CompareTo(b.Item2);
                    }
                    return result;
                });
            }
        }
        public struct Interval<T> where T : struct, IComparable<T>
        {
            public readonly DateTime Start;
            public readonly DateTime End;
            public readonly T Value;
            public Interval(DateTime start, DateTime end, T value)
            {
                Start = start;
                End = end;
                Value = value;
            }
        }
        public delegate T Aggregation<T>(IEnumerable<T> x);
        /// <summary>
        /// t1 and t2 bound one piece of a step, and x is the level that held across it.
        /// </summary>
        public delegate V Calculation<in T, out V>(DateTime t1, DateTime t2, T x);
    }
}
