/*
 * Gets a name from a lambda's body: the member name for x => x.Name, the member under a conversion
 * such as x => (object)x.Id, the parameter's type name for x => x, and an empty string for any
 * other body.
 */
using System;
using System.Linq.Expressions;
/// <summary>
///  Expression 扩展方法
/// </summary>
public static class ExpressionExtension
{
    public static string GetPropertyName<T, TKey>(this Expression<Func<T, TKey>> expr)
    {
        string str = "";
        if (expr.Body is UnaryExpression)//Unary属性
        {
            str = ((MemberExpression)((UnaryExpression)expr.Body).Operand).Member.Name;
        }
        else if (expr.Body is MemberExpression)
        {
            str = ((MemberExpression)expr.Body).Member.Name;
        }
        else if (expr.Body is ParameterExpression)
        {
            str = ((ParameterExpression)expr.Body).Type.Name;
        }
        return str;
    }
}
