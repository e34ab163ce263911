/*
 * Classifies the text output of export, import, physical backup and physical restore runs as
 * success, warning, failure or unknown by regex matching. Callers can use the boolean wrappers,
 * which reduce Check to Kind == Success, or the two-source Check, which joins process output with
 * log-file text first. Check normalizes the text so full-width punctuation, line breaks and
 * repeated spaces do not break the patterns. It then branches by operation: restore goes to
 * DeriveDmrmnResult, backup is decided inline, and export and import run an ordered rule chain in
 * which failure outranks warning and warning outranks success. Each path fills a DmCheckResult
 * with the flags behind its verdict.
 */
using System;
using System.Text;
using System.Text.RegularExpressions;

/// <summary>
/// 达梦执行结果判定扩展
///
/// 兼容历史接口 IsExportSuccess / IsImportSuccess，并新增
/// Check() 方法返回结构化结论（成功 / 有警告 / 失败/未知），
/// 明确区分"提示成功"和"真正成功"，避免 terminate failed with 8 warnings 被误判为成功。
/// </summary>
public enum DmOperationType
{
    /// <summary>导出</summary>
    Export,
    /// <summary>导入</summary>
    Import,
    /// <summary>dmrman 物理恢复：需要 restore/recover/update db_magic 三步同时成功</summary>
    PhysicalRestore,
    /// <summary>dmrman 物理备份：backup successfully</summary>
    PhysicalBackup,
}

public enum DmResultKind
{
    /// <summary>成功：失败对象数 = 0 且没有出现警告</summary>
    Success,
    /// <summary>有警告：提示成功但仍出现警告，需人工核对</summary>
    Warning,
    /// <summary>失败：terminate/import 失败标志、失败对象数>0、或缺失关键成功标志</summary>
    Failed,
    /// <summary>未知：未找到任何成功/失败标志（如中途断掉）</summary>
    Unknown
}

/// <summary>
/// 判定结果结构。
/// Kind: 主判定；
/// Message: 通过判定后的简短说明；
/// FailedObjectCount: 解析自 LOG 中"导出失败对象数 :N / 导入失败对象数 :N"的值，-1 = 未解析到；
/// HasSuccessBanner: 匹配到"终止导出成功 / 导入成功 / Export(import) terminated successfully"类提示成功口令；
/// HasWarningBanner: 匹配到 "出现*N 个警告 / terminated successfully with warnings" 类警告提示；
/// HasNoWarningPhrase: 匹配到"没有出现警告"类反语，明确否定警告；
/// MatchedText: 实际匹配到的原始文本片段，用于日志可追溯性。
/// </summary>
public sealed class DmCheckResult
{
    public DmResultKind Kind { get; set; }
    public string Message { get; set; }

    public int FailedObjectCount { get; set; }
    public bool HasSuccessBanner { get; set; }
    public bool HasWarningBanner { get; set; }
    public bool HasNoWarningPhrase { get; set; }
    public string MatchedText { get; set; }

    /// <summary>
    /// These defaults leave Kind as Unknown and FailedObjectCount at -1, so a result returned
    /// early, or one with no parsed count line, never reads as success or as zero failures. The
    /// three boolean flags start as false.
    /// </summary>
    public DmCheckResult()
    {
        Kind = DmResultKind.Unknown;
        Message = string.Empty;
        FailedObjectCount = -1;
        MatchedText = string.Empty;
    }

    /// <summary>为 true 时仅当 Kind = Success，用于业务侧直接短路判断。</summary>
    public bool IsSuccess { get { return Kind == DmResultKind.Success; } }
}

/// <summary>
/// Holds no mutable state: the regex fields are built once when the class is initialised and shared
/// by every call.
/// </summary>
public static class DmResultChecker
{
    /// <summary>兼容旧用法：仅结论布尔值，语义为 Kind == Success。</summary>
    public static bool IsExportSuccess(string sResult)
    {
        // This is the single-source path, so log-file text is not consulted, and a count line
        // written only to the log file is not seen here.
        return Check(sResult, DmOperationType.Export).IsSuccess;
    }

    /// <summary>兼容旧用法：仅结论布尔值，语义为 Kind == Success。</summary>
    public static bool IsImportSuccess(string sResult)
    {
        return Check(sResult, DmOperationType.Import).IsSuccess;
    }

    /// <summary>dmrman 物理恢复：兼容旧接口，返回 restore/recover/update db_magic 三步全部成功为 true。</summary>
    public static bool IsPhysicalRestoreSuccess(string sResult)
    {
        return Check(sResult, DmOperationType.PhysicalRestore).IsSuccess;
    }

    /// <summary>dmrman 物理备份：兼容旧接口，返回 backup successfully 成功为 true。</summary>
    public static bool IsPhysicalBackupSuccess(string sResult)
    {
        return Check(sResult, DmOperationType.PhysicalBackup).IsSuccess;
    }

    /// <summary>
    /// 新增结构化入口，合并 stdout + 达梦日志文件内容后再做判定。
    /// sLogText 为 LOG 文件内容，作为 stdout 的补集。
    /// </summary>
    public static DmCheckResult Check(string sResult, string sLogText, DmOperationType op)
    {
        // 合并 stdout 与 LOG 文件内容后再判定
        return Check(CombineSources(sResult, sLogText), op);
    }

    /// <summary>
    /// 单源入口。先做全/半角 normalize，关键字匹配大小写不敏感（处理 Import/IMPORT、Terminate/terminate、WITH/with），
    ///分支逻辑：
    ///    1. 匹配明确失败标志（terminate export/import fail(ed|ure)/abort、failed to export/import）→ Failed
    ///    2. 失败对象数>0 → Failed
    ///    3. 匹配警告提示标志（出现*N 个警告 / with warnings）且非否定 → Warning
    ///    4. 失败对象数 = 0 且有成功提示或否定警告 → Success
    ///    5. 仅有成功提示（未解析到失败对象数）→ 弱成功
    ///    6. 以上均不满足 → Unknown
    /// </summary>
    public static DmCheckResult Check(string sResult, DmOperationType op)
    {
        var info = new DmCheckResult();
        // Whitespace-only text is treated like null or empty and returns Unknown before any
        // pattern runs, so every flag stays false and FailedObjectCount stays -1.
        if (string.IsNullOrEmpty(sResult) || sResult.Trim().Length == 0)
        {
            info.Kind = DmResultKind.Unknown;
            info.Message = "输出内容为空，无法判断执行结果。";
            return info;
        }

        // 1. 先做 normalize（全/半角归一）
        var normalized = Normalize(sResult);

        // 2. 物理恢复/备份：成功口令为 restore/recover/update db_magic successfully 而不是（import|export）
        if (op == DmOperationType.PhysicalRestore)
        {
            // Restore returns here, so the count, banner and warning fields set further down are
            // never filled for it; only HasSuccessBanner is set, inside DeriveDmrmnResult.
            return DeriveDmrmnResult(normalized, info);
        }
        if (op == DmOperationType.PhysicalBackup)
        {
            // Backup succeeds only when "backup successfully" appears and the standalone word
            // "failed" appears nowhere. Any other output, including text with neither marker, is
            // Failed rather than Unknown.
            info.HasSuccessBanner = RxPhysicalBackupSuccessBanner.IsMatch(normalized);
            if (info.HasSuccessBanner && !RxPhysicalFailedKeyword.IsMatch(normalized))
            {
                info.Kind = DmResultKind.Success;
                info.Message = "物理备份成功：backup successfully。";
            }
            else
            {
                info.Kind = DmResultKind.Failed;
                info.Message = "物理备份未成功，请查看 RMAN 输出的错误号。";
            }
            return info;
        }

        // 3. 解析失败对象数
        var failedObjectMatch = (op == DmOperationType.Import ? RxFailedImportCount : RxFailedExportCount).Match(normalized);
        int failedObjectCount;
        // Only the first count line is read. For example, "导出失败对象数 : 3" gives 3, and MatchedText
        // holds that line. A digit run too large for int fails TryParse and leaves the count at
        // -1.
        if (failedObjectMatch.Success && int.TryParse(failedObjectMatch.Groups[1].Value, out failedObjectCount))
        {
            info.FailedObjectCount = failedObjectCount;
            info.MatchedText = failedObjectMatch.Value;
        }

        // 4. 匹配成功提示口令（大小写不敏感见 RxSuccessBanner）
        var successBannerMatch = (op == DmOperationType.Import ? RxSuccessBanner : RxExportSuccessBanner).Match(normalized);
        info.HasSuccessBanner = successBannerMatch.Success;
        // MatchedText keeps the count line when one was found and falls back to the banner text
        // otherwise.
        if (successBannerMatch.Success && info.MatchedText.Length == 0)
            info.MatchedText = successBannerMatch.Value;

        // 5. 匹配否定警告短语
        info.HasNoWarningPhrase = RxNoWarning.IsMatch(normalized);

        // 6. 匹配警告提示负载：需要 "出现 N 个警告" / "terminated successfully with warnings"
        info.HasWarningBanner = !info.HasNoWarningPhrase && RxWarningBanner.IsMatch(normalized);

        // 7. 优先判定失败（terminate ... fail(ed|ure|abort) 、 failed to <import|export>）
        if (RxFailureMarker.IsMatch(normalized))
        {
            // The failure marker is tested before the count, so "terminate export failed" yields
            // Failed even when the count line reads 0 and a success banner is present.
            info.Kind = DmResultKind.Failed;
            info.Message = "输出含 terminate ... failed 失败标志，导出/导入未完成。";
            return info;
        }

        // 8. 失败对象数>0 → 失败
        if (info.FailedObjectCount > 0)
        {
            // For example, a count of 2 together with a success banner still gives Failed, with a
            // message naming 2 objects, because this test comes before any banner test.
            info.Kind = DmResultKind.Failed;
            info.Message = string.Format("存在 {0} 个失败对象，请检查日志中的 [WARNING] 与错误行。", info.FailedObjectCount);
            return info;
        }

        // 9. 有警告（非否定）→ Warning，不要和正常成功混淆
        if (info.HasWarningBanner)
        {
            // HasWarningBanner is already false whenever a negation phrase such as "without
            // warnings" occurs anywhere in the text, even if a warning count line also appears, so
            // negation wins. The bare "with warning(s)" alternative matches any sentence
            // containing it.
            info.Kind = DmResultKind.Warning;
            info.Message = "执行结束但出现警告，部分对象可能未处理，需核对日志。";
            return info;
        }

        // 10. 成功：失败对象数=0 + (提示成功 或 否定警告)。
        //     注意顺序：必须放在 HasWarningBanner（警告优先）之后，避免 Oracle 风格 "with warnings" 输出被误判为 Success。
        if (info.FailedObjectCount == 0 && (info.HasSuccessBanner || info.HasNoWarningPhrase))
        {
            // For example, a count of 0 with "Export terminated successfully" gives Success, and a
            // count of 0 with only "without warnings" and no banner also gives Success.
            info.Kind = DmResultKind.Success;
            info.Message = info.HasNoWarningPhrase ? "执行成功：失败对象数为 0，且提示没有出现警告。" : "执行成功：失败对象数为 0。";
            return info;
        }

        // 11. 有成功提示但未解析到失败对象数（极少见的非常规格式）→ 弱成功
        if (info.HasSuccessBanner)
        {
            // Reached when the banner matched but FailedObjectCount is still -1. Kind is still
            // Success here, so IsSuccess and the boolean wrappers return true; only the message
            // differs.
            info.Kind = DmResultKind.Success;
            info.Message = "提示成功，但未找到失败对象数统计行，建议核对 LOG 文件确认。";
            return info;
        }

        // 12. 未命中任何标志
        info.Kind = DmResultKind.Unknown;
        // Also reached when the count line reads 0 but neither a banner nor a negation phrase
        // appears, because the count alone never proves success.
        info.Message = "未找到任何成功标志，疑似执行中断，请检查日志末尾与进程退出码。";
        return info;
    }

    /// <summary>
    /// The standalone word "failed" anywhere outranks the three success lines, so output with all
    /// three plus one "failed" is Failed. When nothing failed but a step is missing, the message
    /// lists each missing step in order. For example, if only restore was seen, the message ends
    /// with "recover; update db_magic;" once the trailing space is trimmed.
    /// </summary>
    private static DmCheckResult DeriveDmrmnResult(string normalized, DmCheckResult info)
    {
        bool hasRestore = RxDmrmnRestoreSuccess.IsMatch(normalized);
        bool hasRecover = RxDmrmnRecoverSuccess.IsMatch(normalized);
        bool hasUpdateDbMagic = RxDmrmnUpdateDbMagicSuccess.IsMatch(normalized);
        info.HasSuccessBanner = hasRestore && hasRecover && hasUpdateDbMagic;
        if (RxPhysicalFailedKeyword.IsMatch(normalized))
        {
            info.Kind = DmResultKind.Failed;
            info.Message = "dmrman 返回 failed，请查看 RMAN 输出中的错误号。";
            return info;
        }
        if (info.HasSuccessBanner)
        {
            info.Kind = DmResultKind.Success;
            info.Message = "物理恢复成功：restore / recover / update db_magic 三步均已成功。";
            return info;
        }
        var missing = new StringBuilder();
        if (!hasRestore) missing.Append("restore; ");
        if (!hasRecover) missing.Append("recover; ");
        if (!hasUpdateDbMagic) missing.Append("update db_magic; ");
        info.Kind = DmResultKind.Failed;
        info.Message = "物理恢复步骤不完整，缺少：" + missing.ToString().Trim();
        return info;
    }

    /// <summary>
    /// Returns whichever side is non-empty unchanged, and joins them with a newline when both have
    /// text. Normalize later turns that newline into a space. If both sides are empty, sResult
    /// (null or empty) is returned, and Check then reports Unknown.
    /// </summary>
    private static string CombineSources(string sResult, string sLogText)
    {
        if (string.IsNullOrEmpty(sLogText)) return sResult;
        if (string.IsNullOrEmpty(sResult)) return sLogText;
        return sResult + "\n" + sLogText;
    }

    /// <summary>
    /// 最小程度 normalize：
    ///   1. 全角句号/括号/冒号/分号/逗号 统一转半角
    ///   2. \r\n\t 统一替换为单空格
    ///   3. 多空格折叠为单空格
    /// 关键字匹配改用 IgnoreCase 的 Regex，避免把英文字母强制 ToLower 丢失语义（ToLower 对少数模糊字符如土耳其 I 会有副作用）。
    /// </summary>
    private static string Normalize(string s)
    {
        if (string.IsNullOrEmpty(s)) return string.Empty;
        var sb = new StringBuilder(s.Length);
        // Characters are mapped one at a time: NBSP, CR, LF and tab become spaces, zero-width
        // space and BOM are dropped, and the listed full-width punctuation becomes ASCII. Every
        // other character, including full-width letters and digits, passes through unchanged.
        for (int i = 0; i < s.Length; i++)
        {
            char c = s[i];
            switch (c)
            {
                case '\u00A0': sb.Append(' '); break;        // NBSP
                case '\u200B': break;                        // 零宽空格 移除
                case '\uFEFF': break;                        // BOM 移除
                case '\u3002': sb.Append('.'); break;        // 全角句号
                case '\uFF1A': sb.Append(':'); break;        // 全角冒号
                case '\uFF0C': sb.Append(','); break;        // 全角逗号
                case '\uFF1B': sb.Append(';'); break;        // 全角分号
                case '\uFF08': sb.Append('('); break;        // 全角左括号
                case '\uFF09': sb.Append(')'); break;        // 全角右括号
                default:
                    if (c == '\r' || c == '\n' || c == '\t')
                        sb.Append(' ');
                    else
                        sb.Append(c);
                    break;
            }
        }
        var result = sb.ToString();
        // 压缩多空格，避免影响 "成功终止   导入" 这种实际输出里可能出现的多空格
        result = System.Text.RegularExpressions.Regex.Replace(result, "[ ]{2,}", " ");
        return result;
    }

    // ------- 全部使用 Compiled 编译一次缓存复用 -------
    /// <summary>导入失败对象数统计行，冒号两边支持半角/全角/空格</summary>
    private static readonly Regex RxFailedImportCount   = new Regex(@"导入失败对象数\s*[:：]\s*(\d+)", RegexOptions.Compiled | RegexOptions.CultureInvariant);
    /// <summary>导出失败对象数统计行，冒号两边支持半角/全角/空格</summary>
    private static readonly Regex RxFailedExportCount   = new Regex(@"导出失败对象数\s*[:：]\s*(\d+)", RegexOptions.Compiled | RegexOptions.CultureInvariant);

    /// <summary>导入成功提示（含原有中文/英文格式）</summary>
    private static readonly Regex RxSuccessBanner        = new Regex(@"成功(?:终止)?导入|导入成功|Import\s+terminated\s+successfully|terminate\s+import\s+success(?:fully)?|successfully\s+imported", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);
    /// <summary>导出成功提示（对称于导入）</summary>
    private static readonly Regex RxExportSuccessBanner  = new Regex(@"成功(?:终止)?导出|导出成功|Export\s+terminated\s+successfully|terminate\s+export\s+success(?:fully)?|successfully\s+exported", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);

    /// <summary>否定警告短语（如"日志中没有出现警告"），匹配表示强成功</summary>
    private static readonly Regex RxNoWarning            = new Regex(@"没有出现警告|未出现警告|没有警告|without\s+warnings?", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);
    /// <summary>警告提示负载：出现*个警告 / with warnings（独立词 "warnings"）</summary>
    private static readonly Regex RxWarningBanner        = new Regex(@"(?:但|仍然|还是)出现警告|出现\s*\d+\s*个警告|terminated\s+successfully\s+with\s+warnings?|\bwith\s+warnings?\b", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);

    /// <summary>明确失败标志：terminate export/import fail(ed|ure)/abort 或 fail(ed) to export/import</summary>
    private static readonly Regex RxFailureMarker        = new Regex(@"terminate\s+(?:export|import)\s+(?:fail(?:ed|ure)?|abort)|fail(?:ed)?\s+to\s+(?:export|import)", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);

    /// <summary>dmrman 成功标志</summary>
    private static readonly Regex RxDmrmnRestoreSuccess  = new Regex(@"restore\s+successfully", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);
    /// <summary>
    /// Each step pattern allows any run of whitespace between words, ignores case and may match
    /// anywhere in the text, so the three success lines can appear in any order.
    /// </summary>
    private static readonly Regex RxDmrmnRecoverSuccess  = new Regex(@"recover\s+successfully", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);
    private static readonly Regex RxDmrmnUpdateDbMagicSuccess = new Regex(@"update\s+db_magic\s+successfully", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);
    /// <summary>
    /// 通用 failed 单词边界匹配（IgnoreCase + 词边界）。
    /// </summary>
    private static readonly Regex RxPhysicalFailedKeyword = new Regex(@"\bfailed\b", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);
    /// <summary>
    /// The backup banner is always tested together with RxPhysicalFailedKeyword. Because that
    /// pattern uses word boundaries, "failed" inside a longer word such as "failedcount" does not
    /// count, but "Failed:" does.
    /// </summary>
    private static readonly Regex RxPhysicalBackupSuccessBanner = new Regex(@"backup\s+successfully", RegexOptions.IgnoreCase | RegexOptions.Compiled | RegexOptions.CultureInvariant);
}
