// Stand-in for the DataStax C# driver for Cassandra (not the vendor's code): the values that a
// CqlCommand reader gives for date and time columns, with the members CassandraHelper reads.
using System;

namespace Cassandra
{
    public class LocalDate
    {
        private readonly DateTime _date;

        internal LocalDate(DateTime date) { _date = date.Date; }

        /// <summary>The date at midnight, offset zero.</summary>
        public DateTimeOffset ToDateTimeOffset() => new DateTimeOffset(_date, TimeSpan.Zero);
    }

    public class LocalTime
    {
        internal LocalTime(TimeSpan timeOfDay) { TotalNanoseconds = timeOfDay.Ticks * 100; }

        /// <summary>Nanoseconds since midnight.</summary>
        public long TotalNanoseconds { get; }
    }
}
