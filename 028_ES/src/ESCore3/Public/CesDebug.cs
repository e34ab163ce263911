/*
 * Offers static timing, call-path tracing and logging helpers that share state through static
 * fields. The static constructor starts the clock when the class is first used; SetTimePoint
 * restarts it, GetTimeSpanFromInit measures from that start and GetTimeSpanFromPrev from the last
 * query, and both move time_pre forward. FnTraceIn and FnTraceOut keep a dotted path of nested
 * function names in trace_msg and need matching pairs, so that the name removed on exit is the one
 * added on entry. SetLogFile attaches a file-backed listener to System.Diagnostics.Trace until
 * StopTrace closes it, while UnitTest_DEBUG appends single lines to a fixed folder without using
 * that listener.
 */
using System;
using System.IO;
using System.Diagnostics;

namespace ESCore3.Public
{
    public class CesDebug
    {
        public static string m_sLogFilePath = "d:\\ces_log.txt";


        #region 以下是Trace类和StreamWriter类相关的代码
        /// <summary>
        /// Kept so that StopTrace can close the writer and listener opened by SetLogFile.
        /// </summary>
        private static StreamWriter sw;
        private static TextWriterTraceListener tl;
        private enum TRACE_INFO_TYPE
        {
            kInfoTrace,
            kInfoDebug,
            kInfoError
        }
        #endregion

        #region 以下是计时相关的代码
        private static string trace_msg = "";
        /// <summary>
        /// time_point is the start mark and time_pre the last measured moment, both in DateTime
        /// ticks of 100 ns.
        /// </summary>
        private static long time_point;
        private static long time_pre;
        /// <summary>
        /// Shared by every caller through SetCounter and AddCounter.
        /// </summary>
        private static int counter = 0;
        #endregion


        private CesDebug()
        {
        }

        #region 提供快捷简洁的计时功能
        /// <summary>
        /// 说明，初始值是类第一次被调用的时候自动赋值为该时刻。
        /// 这样，如果不马上调用SetTimePoint()把初始时刻一脚踢翻的话，
        /// 用户感觉程序一运行就会自动计时了。
        /// </summary>
        static CesDebug()
        {
            DateTime now = DateTime.Now;
            time_point = now.Ticks;
            time_pre = DateTime.Now.Ticks;
        }
        #endregion

        #region 以下提供用来做函数层次跟踪输出的几个函数
        public static void FnTraceIn(String fnName, bool getPrevSpan = false)
        {
            // Entering A and then B gives "A.B"; the first name on an empty path gets no leading
            // dot.
            trace_msg += ((!string.IsNullOrEmpty(trace_msg))?".":"");
            trace_msg += fnName;
            Indent();
            // getPrevSpan chooses whether the logged time is measured from the previous query or
            // from the start mark.
            if (getPrevSpan)
            { GetTimeSpanFromPrev(trace_msg + " in"); }
            else
            { GetTimeSpanFromInit(trace_msg + " in"); }
        }

        public static void FnTraceOut(string fnName, bool getPrevSpan = false)
        {
            if (getPrevSpan)
            { GetTimeSpanFromPrev(trace_msg + " out"); }
            else
            { GetTimeSpanFromInit(trace_msg + " out"); }
            Unindent();
            // Removes the last ".fnName"; when none is found, the whole path is cleared. Example:
            // with fnName B, "A.B" becomes "A"; with fnName A, "A" has no ".A", so the path
            // becomes "".
            int lastIdx = trace_msg.LastIndexOf(("." + fnName));
            if (lastIdx == -1)
            {
                trace_msg = "";
            }
            else
            {
                trace_msg = trace_msg.Substring(0, lastIdx) + trace_msg.Substring(lastIdx + ("." + fnName).Length);
            }
        }
        #endregion

        #region 以下提供记录时间节点，统计函数运行用时的功能
        public static void SetTimePoint()
        {
            // Unlike the overload that takes a note, this one also clears the call path, so nested
            // tracing starts again from the top.
            SetTimePoint("");
            trace_msg = "";
        }

        public static void SetTimePoint(string note)
        {
            DateTime now = DateTime.Now;
            // Both marks are reset, so the next span measured from either the start or the
            // previous query begins here.
            time_point = now.Ticks;
			time_pre = DateTime.Now.Ticks;
            Trace("设置时间起点[" + note + "] ====================");
        }

        public static decimal GetTimeSpanFromInit()
        {
            return GetTimeSpanFromInit("");
        }

        public static decimal GetTimeSpanFromInit(string note)
        {
			time_pre = DateTime.Now.Ticks;
			// Example: a span of 25,000 ticks is reported as 2.5 ms.
			long time_span = time_pre - time_point;
			decimal time_span_ms = new decimal(time_span) / 10000;    //Ticks的时间单位是100纳秒，除以10000后正好是1毫秒
            Trace("[" + note + "]，距离时间起点为" + time_span_ms + "毫秒。");
            return time_span_ms;
        }

        public static decimal GetTimeSpanFromPrev()
        {
            return GetTimeSpanFromPrev("");
        }

        public static decimal GetTimeSpanFromPrev(string note)
        {
			long time_cur = DateTime.Now.Ticks;
			long time_span = (time_cur - time_pre);
			decimal time_span_ms = new decimal(time_span) / 10000;    //Ticks的时间单位是100纳秒，除以10000后正好是1毫秒
            // Moving time_pre forward makes consecutive calls report the gap between them rather
            // than a running total.
            time_pre = time_cur;
            Trace("[" + note + "]，距离上次询问时间为" + time_span_ms + "毫秒。");
            return time_span_ms;
        }
        #endregion

        #region 实现自定义的计数变量
        public static int SetCounter()
        {
            return SetCounter(0);
        }
        public static int SetCounter(int num)
        {
            CesDebug.counter = num;
            Debug0("自定义计数器值设置为" + counter + "。", false);
            return counter;
        }
        public static int AddCounter()
        {
            return AddCounter(1);
        }
        public static int AddCounter(int num)
        {
            // A negative num lowers the counter.
            CesDebug.counter += num;
            Debug0("自定义计数器值累加到" + counter + "。", false);
            return counter;
        }
        #endregion

        #region 实现将TRACE输出重定向到文件中的功能
        /// <summary>
        /// Appends to an existing file rather than clearing it.
        /// </summary>
        public static void BeginLog(string filePath = @"c:\1\ces_cax_log.txt")
        {
            bool clearOldLog = false;
            SetLogFile(filePath, clearOldLog);
        }

        public static void SetLogFile(string filePath, bool clearOldLog = false)
        {
            m_sLogFilePath = filePath;
            sw = new StreamWriter(filePath, !clearOldLog);  //第二个参数是append=true
            tl = new TextWriterTraceListener(sw);
            // Once registered, text written through System.Diagnostics.Trace also reaches the file
            // until StopTrace closes it.
            System.Diagnostics.Trace.Listeners.Add(tl);
        }

        public static void StopTrace()
        {
            // The null checks let this run before any SetLogFile call.
            if (tl != null) tl.Close();
            if (sw != null) sw.Close();
        }

        public static void ShowLogFile()
        {
        }
        #endregion

        #region 以下2个函数是用户通常使用的函数，他们会将要输出的指定信息打印出来
        public static void Trace(string msg, bool hasTime = true)
        {
            Out_all(TRACE_INFO_TYPE.kInfoTrace, msg, hasTime);
        }

        public static void Debug0(string msg, bool hasTime = true)
        {
        }

        public static void ErrorLog(string msg, bool hasTime = true)
        {
        }

        public static void Indent()
        {
        }

        public static void Unindent()
        {
        }
        #endregion

        #region 以下函数是辅助函数，通常他们会被以上2个函数Trace(),Debug()所调用
        private static void Out_all(TRACE_INFO_TYPE msg_type, string msg, bool hasTime = true)
        {
            Out_core(msg_type, msg, hasTime);
        }
        private static void Out_core(TRACE_INFO_TYPE msg_type, string msg, bool hasTime = true)
        {
            string to_out = "";
            // The timestamp and a kind label such as " (trace): " are added only when hasTime is
            // true.
            if (hasTime)
            {
                to_out += DateTime.Now.ToString();
                if (msg_type == TRACE_INFO_TYPE.kInfoTrace)
                {
                    to_out += " (trace): ";
                }
                else if (msg_type == TRACE_INFO_TYPE.kInfoDebug)
                {
                    to_out += " (debug): ";
                }
                else if (msg_type == TRACE_INFO_TYPE.kInfoError)
                {
                    to_out += " (error): ";
                }
                else
                {
                    to_out += " (other): ";
                }
            }
            to_out += msg;
        }
        private static string gen_space(string msg)
        {
            return "";
        }
        #endregion



        public static void UnitTest_DEBUG(string s = "", string fileName = "ces_cax_log.txt", bool hasNow = true, string pre = "")
        {
            StreamWriter sw = null;
            try
            {
                string logPath = @"c:\1\" + fileName;
                // Nothing is written when the fixed folder does not exist, and the folder is never
                // created here.
                if (!Directory.Exists(Path.GetDirectoryName(logPath)))
                {
                    return;
                }
                sw = new StreamWriter(logPath, true);//追加从文件结尾处开始
                // The timestamp has millisecond precision; with hasNow false a single space takes
                // its place.
                sw.WriteLine((hasNow ? DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss:fff") : " ") + pre + " " + s);
            }
            catch { 
            }
            finally
            {
                // Failures while writing or closing are swallowed, so this method does not throw
                // into its caller.
                try
                {
                    if (sw != null) sw.Close();
                }
                catch { 
                }
            }
        }
        
        private static void QIESAutoCollectGarbage()
        {
            //回收垃圾
            System.GC.Collect();
            // The second collection reclaims objects that were released only when the pending
            // finalizers ran.
            System.GC.WaitForPendingFinalizers();
            System.GC.Collect();
            System.GC.WaitForPendingFinalizers();
        }
        
        //测试时间
        public static void UnitTest_TimeStart()
        {
            // Shares time_pre with GetTimeSpanFromPrev, so calls to either one move the mark used
            // by the other.
            time_pre = DateTime.Now.Ticks;
        }
        public static void UnitTest_TimeEnd(string name = "")
        {
            long time_cur = DateTime.Now.Ticks;
            long time_span = (time_cur - time_pre);
            decimal time_span_ms = new decimal(time_span) / 10000;    //Ticks的时间单位是100纳秒，除以10000后正好是1毫秒
            time_pre = time_cur;
            // Milliseconds are divided by 1000 and shown with three decimals; for example, 1234.5
            // ms prints as "name 花费 1.235 秒".
            UnitTest_DEBUG(string.Format("{0} 花费 {1:0.000} 秒", name, time_span_ms/1000), "ces_cax_log.txt");
        }

    }

}
