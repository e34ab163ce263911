/*
 * Classifies the text output of database export, import, physical backup and physical restore runs
 * as Success, Warning, Failed or Unknown by matching Chinese and English phrases. Check rejects
 * blank input, normalizes the text once, then branches on the operation. Restore goes to
 * CheckPhysical, backup is decided inline, and export/import combine a failed-object count,
 * success banners, warning phrases and failure banners in a fixed priority order. The Is*Success
 * wrappers reduce the result to IsSuccess, and the three-argument Check first joins result and log
 * text with Merge. All patterns are static and compiled, and no state is kept between calls.
 */
using System;
using System.Text;
using System.Text.RegularExpressions;

public static class DmResultChecker
{
    /// <summary>
    /// Both colon forms are accepted, though Normalize has already turned full-width colons into
    /// ASCII ones before any match runs.
    /// </summary>
    private static readonly Regex ImportFailedCountRegex = new Regex(
        @"导入失败对象数\s*[:：]\s*(\d+)",
        RegexOptions.Compiled | RegexOptions.CultureInvariant);

    private static readonly Regex ExportFailedCountRegex = new Regex(
        @"导出失败对象数\s*[:：]\s*(\d+)",
        RegexOptions.Compiled | RegexOptions.CultureInvariant);

    /// <summary>
    /// Banner patterns only set HasSuccessBanner; they decide the outcome only when no failure
    /// banner, positive failed count or warning was found.
    /// </summary>
    private static readonly Regex ImportBannerRegex = new Regex(
        @"成功(?:终止)?导入|导入成功|Import\s+terminated\s+successfully|terminate\s+import\s+success(?:fully)?|successfully\s+imported",
        RegexOptions.Compiled | RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

    private static readonly Regex ExportBannerRegex = new Regex(
        @"成功(?:终止)?导出|导出成功|Export\s+terminated\s+successfully|terminate\s+export\s+success(?:fully)?|successfully\s+exported",
        RegexOptions.Compiled | RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

    /// <summary>
    /// A match here cancels any WarningRegex match when HasWarningBanner is computed in Check.
    /// </summary>
    private static readonly Regex NoWarningRegex = new Regex(
        @"没有出现警告|未出现警告|没有警告|without\s+warnings?",
        RegexOptions.Compiled | RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

    private static readonly Regex WarningRegex = new Regex(
        @"(?:但|仍然|还是)出现警告|出现\s*\d+\s*个警告|terminated\s+successfully\s+with\s+warnings?|\bwith\s+warnings?\b",
        RegexOptions.Compiled | RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

    // terminate export ... failed / terminate import ... failed，属于真失败
    private static readonly Regex FailedBannerRegex = new Regex(
        @"terminate\s+(?:export|import)\s+(?:fail(?:ed|ure)?|abort)|fail(?:ed)?\s+to\s+(?:export|import)",
        RegexOptions.Compiled | RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

    private static readonly Regex RestoreOkRegex = new Regex(
        @"restore\s+successfully",
        RegexOptions.Compiled | RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

    private static readonly Regex RecoverOkRegex = new Regex(
        @"recover\s+successfully",
        RegexOptions.Compiled | RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

    private static readonly Regex DbMagicOkRegex = new Regex(
        @"update\s+db_magic\s+successfully",
        RegexOptions.Compiled | RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

    /// <summary>
    /// This matches the bare word "failed" anywhere in the text, so one such word fails a physical
    /// backup or restore even when every success line is present.
    /// </summary>
    private static readonly Regex RmanFailedRegex = new Regex(
        @"\bfailed\b",
        RegexOptions.Compiled | RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

    private static readonly Regex BackupOkRegex = new Regex(
        @"backup\s+successfully",
        RegexOptions.Compiled | RegexOptions.CultureInvariant | RegexOptions.IgnoreCase);

    public static bool IsExportSuccess(string sResult)
    {
        DmCheckResult r = Check(sResult, DmOperationType.Export);
        return r.IsSuccess;
    }

    public static bool IsImportSuccess(string sResult)
    {
        DmCheckResult r = Check(sResult, DmOperationType.Import);
        return r.IsSuccess;
    }

    public static bool IsPhysicalRestoreSuccess(string sResult)
    {
        DmCheckResult r = Check(sResult, DmOperationType.PhysicalRestore);
        return r.IsSuccess;
    }

    public static bool IsPhysicalBackupSuccess(string sResult)
    {
        DmCheckResult r = Check(sResult, DmOperationType.PhysicalBackup);
        return r.IsSuccess;
    }

    public static DmCheckResult Check(string sResult, string sLogText, DmOperationType op)
    {
        string merged = Merge(sResult, sLogText);
        return Check(merged, op);
    }

    public static DmCheckResult Check(string sResult, DmOperationType op)
    {
        DmCheckResult res = new DmCheckResult();
        // The Trim test makes whitespace-only output Unknown, the same as null or empty output.
        if (string.IsNullOrEmpty(sResult) || sResult.Trim().Length == 0)
        {
            res.Kind = DmResultKind.Unknown;
            res.Message = "输出内容为空，无法判断执行结果。";
            return res;
        }

        string t = Normalize(sResult);

        if (op == DmOperationType.PhysicalRestore)
            return CheckPhysical(t, res);

        if (op == DmOperationType.PhysicalBackup)
        {
            res.HasSuccessBanner = BackupOkRegex.IsMatch(t);
            if (res.HasSuccessBanner && !RmanFailedRegex.IsMatch(t))
            {
                res.Kind = DmResultKind.Success;
                res.Message = "物理备份成功：backup successfully。";
            }
            else
            {
                res.Kind = DmResultKind.Failed;
                res.Message = "物理备份未成功，请查看 RMAN 输出的错误号。";
            }
            return res;
        }

        // Only the count line for the requested direction is read. If the digits overflow int,
        // TryParse fails and FailedObjectCount and MatchedText keep the values DmCheckResult
        // starts with.
        Regex failRe = op == DmOperationType.Import ? ImportFailedCountRegex : ExportFailedCountRegex;
        Match mFail = failRe.Match(t);
        if (mFail.Success)
        {
            int n;
            if (int.TryParse(mFail.Groups[1].Value, out n))
            {
                res.FailedObjectCount = n;
                res.MatchedText = mFail.Value;
            }
        }

        Regex bannerRe = op == DmOperationType.Import ? ImportBannerRegex : ExportBannerRegex;
        Match mBanner = bannerRe.Match(t);
        res.HasSuccessBanner = mBanner.Success;
        // The banner text is stored only when no count line was captured, so MatchedText prefers
        // the count line.
        if (mBanner.Success && res.MatchedText.Length == 0)
            res.MatchedText = mBanner.Value;

        res.HasNoWarningPhrase = NoWarningRegex.IsMatch(t);
        bool hasWarn = WarningRegex.IsMatch(t);
        // A no-warning phrase wins over any warning phrase in the same text.
        res.HasWarningBanner = !res.HasNoWarningPhrase && hasWarn;

        bool hasFailedBanner = FailedBannerRegex.IsMatch(t);

        // Priority is failure banner, then a positive count, then a warning, then success. For
        // example, output with a success banner and an export failed count of 2 is Failed, because
        // the count is tested before the banner.
        if (hasFailedBanner)
        {
            res.Kind = DmResultKind.Failed;
            res.Message = "输出含 terminate ... failed 失败标志，导出/导入未完成。";
        }
        else if (res.FailedObjectCount > 0)
        {
            res.Kind = DmResultKind.Failed;
            res.Message = string.Format("存在 {0} 个失败对象，请检查日志中的 [WARNING] 与错误行。", res.FailedObjectCount);
        }
        else if (res.HasWarningBanner)
        {
            res.Kind = DmResultKind.Warning;
            res.Message = "执行结束但出现警告，部分对象可能未处理，需核对日志。";
        }
        else if (res.FailedObjectCount == 0 && (res.HasSuccessBanner || res.HasNoWarningPhrase))
        {
            res.Kind = DmResultKind.Success;
            res.Message = res.HasNoWarningPhrase
                ? "执行成功：失败对象数为 0，且提示没有出现警告。"
                : "执行成功：失败对象数为 0。";
        }
        else if (res.HasSuccessBanner)
        {
            res.Kind = DmResultKind.Success;
            res.Message = "提示成功，但未找到失败对象数统计行，建议核对 LOG 文件确认。";
        }
        else
        {
            res.Kind = DmResultKind.Unknown;
            res.Message = "未找到任何成功标志，疑似执行中断，请检查日志末尾与进程退出码。";
        }

        return res;
    }

    private static DmCheckResult CheckPhysical(string t, DmCheckResult r)
    {
        // Restore success needs all three markers, but the "failed" word check below runs first
        // and overrides them.
        bool okRestore = RestoreOkRegex.IsMatch(t);
        bool okRecover = RecoverOkRegex.IsMatch(t);
        bool okMagic = DbMagicOkRegex.IsMatch(t);
        r.HasSuccessBanner = okRestore && okRecover && okMagic;

        bool hasFailed = RmanFailedRegex.IsMatch(t);
        if (hasFailed)
        {
            r.Kind = DmResultKind.Failed;
            r.Message = "dmrman 返回 failed，请查看 RMAN 输出中的错误号。";
            return r;
        }

        if (r.HasSuccessBanner)
        {
            r.Kind = DmResultKind.Success;
            r.Message = "物理恢复成功：restore / recover / update db_magic 三步均已成功。";
        }
        else
        {
            // Each missing step adds "name; ". For example, output with only restore and recover
            // lines gives "update db_magic;", because Trim removes just the trailing space.
            StringBuilder miss = new StringBuilder();
            if (!okRestore) miss.Append("restore; ");
            if (!okRecover) miss.Append("recover; ");
            if (!okMagic) miss.Append("update db_magic; ");
            r.Kind = DmResultKind.Failed;
            r.Message = "物理恢复步骤不完整，缺少：" + miss.ToString().Trim();
        }

        return r;
    }

    /// <summary>
    /// A null or empty side is dropped rather than joined. The newline separator becomes a space
    /// later in Normalize.
    /// </summary>
    private static string Merge(string a, string b)
    {
        if (string.IsNullOrEmpty(b)) return a;
        if (string.IsNullOrEmpty(a)) return b;
        return a + "\n" + b;
    }

    /// <summary>全角标点 → 半角，便于匹配 "没有出现警告。" 与 "出现警告！"。</summary>
    private static string Normalize(string s)
    {
        // Zero-width spaces and byte-order marks are removed. No-break spaces, CR, LF and tabs
        // become spaces, so multi-line output is matched as one line.
        if (string.IsNullOrEmpty(s)) return string.Empty;
        StringBuilder sb = new StringBuilder(s.Length);
        for (int i = 0; i < s.Length; i++)
        {
            char c = s[i];
            switch (c)
            {
                case '。': sb.Append('.'); break;
                case '：': sb.Append(':'); break;
                case '，': sb.Append(','); break;
                case '；': sb.Append(';'); break;
                case '（': sb.Append('('); break;
                case '）': sb.Append(')'); break;
                case '\u00A0': sb.Append(' '); break;
                case '\u200B': break;
                case '\uFEFF': break;
                default:
                    if (c == '\r' || c == '\n' || c == '\t')
                        sb.Append(' ');
                    else
                        sb.Append(c);
                    break;
            }
        }
        string r = sb.ToString();
        // Runs of two or more spaces collapse to one. For example, a full-width colon, then CR, LF
        // and a space, then "3" becomes ": 3", which the count patterns read as 3.
        r = Regex.Replace(r, "[ ]{2,}", " ");
        return r;
    }
}
