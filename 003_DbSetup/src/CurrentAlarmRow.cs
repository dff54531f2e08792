/*
 * A plain data row for one current alarm: the loop it belongs to, its type and level, its float
 * value and its time.
 */
using System;

namespace DbSetup
{
    public class CurrentAlarmRow
    {
        public decimal AlarmID { get; set; }
        public decimal LoopID { get; set; }
        public string LoopName { get; set; }
        public string Type { get; set; }
        public string Level { get; set; }
        public float Value { get; set; }
        public DateTime TimeStamp { get; set; }
    }
}
