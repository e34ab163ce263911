
namespace VelbeTra
{
    #region enums

    /// <summary>
    /// 系统相关枚举
    /// </summary>
    public enum CesEnum_DBCheckType
    {
        /// <summary>
        /// 系统索引
        /// </summary>
        SysIdx,
        /// <summary>
        /// []符号
        /// </summary>
        SquareBrackets,
        /// <summary>
        /// 系统视图
        /// </summary>
        SysView,
        /// <summary>
        /// DBCheck中创建的视图
        /// </summary>
        CustomView
    }

#if DUPLICATE_COPY // 028's CommonLib copy is built
    /// <summary>
    /// No explicit values are given, so Succ is 0 and Fail is 1. Reordering the members swaps the
    /// stored meaning.
    /// </summary>
    public enum CesEnum_DBCheckState
    {
        Succ, Fail
    }
#endif

    #endregion

#if DUPLICATE_COPY // 028_ES/src/ESHomeRepo.cs is the fuller copy
    /// <summary>
    /// 位于系统面板下方的存放各类系统安全型参数的类
    /// </summary>
    public class ESHomeRepo : BOSet
    {
        /// <summary>
        /// ESHomeRepo error numbers start from 55600, keeping them apart from the 3000 range used
        /// by ESGlobalSafeRepo.
        /// </summary>
        const int cnnErrOffSet = 55600;
        ESHome home;
        enum ErrNos
        {
            Undefined = -1
        }
    }
#endif
}
