/*
 * A plain settable property bag describing one chart: its id, title and whether to show it, type,
 * Ind, option and style.
 */
using System;

namespace ObmeNix.Models {
    public class ChartControl {
        public int Id { get; set; }
        public string Title { get; set; }
        public bool ShowTitle { get; set; }
        public string Type { get; set; }
        public int Ind { get; set; }
        public string Option { get; set; }
        public string Style { get; set; }
    }
}
