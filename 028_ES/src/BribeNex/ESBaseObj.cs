/*
 * Abstract base that holds a CESError for an object's last error. The SetErr overloads record a
 * message, a message looked up from resources for an error code, or an exception, using -1 when no
 * code is given. PushErr puts a new message in front of the current one, and the ThrowError
 * methods raise an error as an ESCustomedException.
 */
using System;

// ES 核心对象
// 基本工作是定义基础对象的各种操作

// 将所有的基础对象集成到一起，避免相互调用可能存在的顺序问题

namespace BribeNex
{
	public abstract class ESBaseObj
	{
        /// <summary>
        /// Error number used whenever no code is supplied.
        /// </summary>
        const int ERROR_CODE = -1;
		#region 属性
        abstract public CLDBCommon.DBMSTypes DBMSType2 { get; set; }
        
        public CESError ErrInfo { get { return m_err; } }
		public int ErrNumber { get { return m_err.ErrNumber; } }
		public string ErrDescription { get { return m_err.ErrDescription;  } }
		public string ErrSource { get { return m_err.ErrSource;  } }
		protected CESError m_err = new CESError();
		#endregion

		#region 基础方法

        protected void SetErr(string errMsg, CESEnum_ErrType errType = CESEnum_ErrType.Customed, string errSource = "")
        {
            this.m_err.SetError(ERROR_CODE, errMsg, "", errType);
        }
        protected void SetErr(string errMsg, int errCode, CESEnum_ErrType errType = CESEnum_ErrType.Customed)
        {
            this.m_err.SetError(errCode, errMsg, "", errType);
        }
        protected void SetErr(int errCode, CESEnum_ErrType errType = CESEnum_ErrType.Customed, params string[] paras)
        {
            string msg = "";
            // The text comes from ResourceExternal for the code, with paras passed along to it.
            msg = ResourceExternal.ErrMsg(errCode, paras);
            this.m_err.SetError(errCode, msg, "", errType);
        }
        protected void SetErr(int errCode, params string[] paras)
        {
            string msg = "";
            msg = ResourceExternal.ErrMsg(errCode, paras);
            this.m_err.SetError(errCode, msg, "", CESEnum_ErrType.Customed);
        }
        protected void SetErr(ESProgException ex)
        {
            this.m_err.SetError(ex, ERROR_CODE, CESEnum_ErrType.ProgramErr);
        }
        protected void SetErr(ESUserInputException ex)
        {
            this.m_err.SetError(ex, ERROR_CODE, CESEnum_ErrType.UserError);
        }
        protected void SetErr(ESCustomedException ex)
        {
            // Custom exceptions keep their own error number; the other exception overloads use -1
            // with a type chosen by the exception's class.
            this.m_err.SetError(ex, ex.errNumber, CESEnum_ErrType.Customed);
        }
        protected void SetErr(Exception ex)
        {
            this.m_err.SetError(ex, ERROR_CODE, CESEnum_ErrType.Undefined);
        }
        protected void SetErr(CESError e)
        {
            // Unlike the other overloads, this puts e itself in place of the held error instead of
            // calling SetError on it.
            m_err = e;
        }

        protected void PushErr(string errMsg)
        {
            string oldMsg = this.m_err.ErrDescription;
            // Example: with "disk full" stored, PushErr("save failed") leaves "save failed disk
            // full" with type Customed.
            this.m_err.SetError(errMsg + " " + oldMsg, CESEnum_ErrType.Customed);
        }
        protected void PushErr(CESError e)
        {
            string oldMsg = this.m_err.ErrDescription;
            this.m_err.SetError(e.ErrDescription + " " + oldMsg, CESEnum_ErrType.Customed);
        }

        protected void ClearErr()
		{
			m_err.Reset();
		}

		protected string GetErrMsg(int errcode, params string[] paras)
		{
			return ResourceExternal.ErrMsg(errcode, paras);
		}
		
        protected void ThrowError(CESError e)
        {
        	// The number goes in parentheses after the text, so error 12 with text "x" throws
        	// "x(12)".
        	string errmsg = e.ErrDescription + "(" + e.ErrNumber.ToString() + ")";
        	throw new ESCustomedException(errmsg, e.ErrNumber);
        }
        protected static void ThrowError1(CESError e)
        {
            string errmsg = e.ErrDescription + "(" + e.ErrNumber.ToString() + ")";
            throw new ESCustomedException(errmsg, e.ErrNumber);
        }
        protected void ThrowError(int errcode, params string[] paras)
        {
        	string errmsg = ResourceExternal.ErrMsg(errcode, paras) + "(" + errcode.ToString() + ")";
        	throw new ESCustomedException(errcode, paras);
        }
        protected void ThrowError(string msg)
        {
            // A message-only throw carries -1 as its number.
            throw new ESCustomedException(msg, ERROR_CODE);
        }

		#endregion
	}
}
