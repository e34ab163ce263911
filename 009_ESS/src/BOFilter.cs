/*
 * Holds one filter condition as an operator string, two single operand values and a list of
 * values, each exposed through a plain get/set property that stores whatever it is given.
 */
using System.Collections.Generic;
using System.Runtime.CompilerServices;

public class BOFilter {
    private List<object> m_vals;
    private string m_op;
    private object m_val1;
    private object m_val2;

    public string op {
        [MethodImpl( MethodImplOptions.NoInlining )]
        get { return m_op; }

        [MethodImpl( MethodImplOptions.NoInlining )]
        set { m_op = value; }
    }

    public object val1 {
        [MethodImpl( MethodImplOptions.NoInlining )]
        get { return m_val1; }

        [MethodImpl( MethodImplOptions.NoInlining )]
        set { m_val1 = value; }
    }

    public object val2 {
        [MethodImpl( MethodImplOptions.NoInlining )]
        get { return m_val2; }

        [MethodImpl( MethodImplOptions.NoInlining )]
        set { m_val2 = value; }
    }

    public List<object> vals {
        [MethodImpl( MethodImplOptions.NoInlining )]
        get { return m_vals; }

        [MethodImpl( MethodImplOptions.NoInlining )]
        set { m_vals = value; }
    }

    /// <summary>
    /// Starts vals as an empty list so callers can add to it at once; the vals setter can still
    /// replace it with any list or null.
    /// </summary>
    [MethodImpl( MethodImplOptions.NoInlining )]
    public BOFilter() {
        m_vals = new List<object>();
    }
}
