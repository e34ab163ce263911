/*
 * Stores two guide display flags and a creation time for one user id.
 */
using System;

namespace MiviBex.Model
{
    public class ES_BIGuideModel
    {
        public int UserId { get; set; }
        public bool ShowGuide { get; set; }
        public bool ShowDesignGuide { get; set; }
        public DateTime CreateTime { get; set; }
    }
}
