/*
 * Plain settings for a calendar export: a start and end date plus the personnel and team IDs to
 * include.
 */
using System;
using System.Collections.Generic;

namespace Nortavex.Business.CRM.Activity
{
    public class CalendarExportSettings
    {
        public DateTime DateStart { get; set; }
        public DateTime DateEnd { get; set; }
        public IEnumerable<long> Personnels { get; set; }
        public IEnumerable<long> Teams { get; set; }
    }
}
