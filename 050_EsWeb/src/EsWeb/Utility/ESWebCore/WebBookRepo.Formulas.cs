namespace EsWeb.Utility.ESWebCore
{
    public partial class WebBookRepo
    {
        /// <summary>
        /// Formula cell (sh, r, c), and the formulas that read it, join the formulas to calculate; with onlyCalBlank
        /// only while the cell is still empty.
        /// </summary>
        private void GetNeedCalOnRCNode(int sh, int r, int c, bool onlyCalBlank = true)
        {
            var key = ESCalculator.joinId(sh, r, c);
            ESWebFormula f;
            if (m_hFormulaCells.ContainsKey(key) || !m_hAllFormula.TryGetValue(key, out f)) return;
            if (onlyCalBlank)
            {
                var cell = Util.GetCell(m_oXlBookData.cells, sh, r, c);
                if (cell != null && !string.IsNullOrEmpty(cell.v)) return;
            }
            m_hFormulaCells.Add(key, f);
            moCalculator.getNeedCalCellsByParam(sh, r, c, m_hAllFormula, ref m_hFormulaCells);
        }

        /// <summary>When the book opens: the formulas whose cells are still empty, with the formulas that read them.</summary>
        private void getFomulaCellsOnPageLoad()
        {
            foreach (var f in m_hAllFormula.Values.ToList())
                GetNeedCalOnRCNode(f.sh, f.r, f.c, true);
        }
    
        /// <summary>
        /// Marks the cells the formulas read (auto bit 1, beside the rules' 2, charts' 4 …): a change there makes the
        /// client ask for a recalculation.
        /// </summary>
        private void getAutoChgByFormulors(bool upd = false)
        {
            foreach (var f in m_hAllFormula.Values)
                foreach (var pa in f.pas)
                {
                    if (pa.sh == 0) continue;
                    for (var r = pa.r1_pc; r <= Math.Max(pa.r1_pc, pa.r2_pc); r++)
                        for (var c = pa.c1_pc; c <= Math.Max(pa.c1_pc, pa.c2_pc); c++)
                            pushInHashTable(pa.sh, r, c, 1, upd);
                }
        }
    
        /// <summary>
        /// Marks in the book's cells what a change of each sets off (formulas, rules, charts, conditional formats,
        /// decoded bar codes), as the VB site's GetAutoPostbackCells does, through 050's getAutoChg pieces.
        /// </summary>
        private void AppendAuto2ArrV()
        {
            getAutoChgByFormulors();
            getAutoChgByRule();
            getAutoChgByChart();
            getAutoChgByFmtCondition();
            GetAutoChgByDecode();
        }
    }
}
