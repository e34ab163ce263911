/*
 * Holds one listing entry's attributes as settable auto-properties and contains no logic, so the
 * code that fills it decides how Origin, OriginArr and Name relate. Being a struct, it is copied
 * on assignment.
 */
using System;
using System.Security.Cryptography;
namespace MiviBex.Common
{
    public struct FileStruct
    {
        public string Origin
        {
            get;
            set;
        }
        public string[] OriginArr
        {
            get;
            set;
        }
        public string Flags
        {
            get;
            set;
        }
        public string Owner
        {
            get;
            set;
        }
        public string Group
        {
            get;
            set;
        }
        public Boolean IsDirectory
        {
            get;
            set;
        }
        public DateTime UpdateTime
        {
            get;
            set;
        }
        public string Name
        {
            get;
            set;
        }
        /// <summary>
        /// The size is an int, so values above int.MaxValue cannot be stored here.
        /// </summary>
        public int Size
        {
            get;
            set;
        }
    }
}
