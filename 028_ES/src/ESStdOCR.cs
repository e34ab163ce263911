/*
 * Holds one OCR template: its OCR name, its OCR type, and the result parts. Each part carries an
 * id, a name and a type. The parts list starts empty and can be replaced as a whole through
 * ResultParts.
 */
using System.Collections.Generic;

public class ESOCRPart
{
	public string PartName { get; set; }

	public int PartId { get; set; }

	public int PartType { get; set; }
}

public class ESStdOCR : StdBase
{
	string m_strOCRName;
	CESEnum_OCRType m_enOcrType;
	List<ESOCRPart> m_listParts = new List<ESOCRPart>();
	public string OCRName 
	{ 
		get
		{
			return this.m_strOCRName;
		} 
		set 
		{
			this.m_strOCRName = value;
		} 
	}
	/// <summary>
	/// OCR类型
	/// </summary>
	public CESEnum_OCRType OCRType 
	{ 
		get 
		{ 
			return this.m_enOcrType; 
		} 
		set 
		{
			this.m_enOcrType = value; 
		} 
	}

	/// <summary>
	/// 存储所有的结果参数id，名称，类型
	/// </summary>
	public List<ESOCRPart> ResultParts 
	{ 
		get 
		{ 
			return m_listParts; 
		} 
		set 
		{ 
			this.m_listParts = value; 
		} 
	}
}
