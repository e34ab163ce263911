/*
 * Turns a lambda such as x => x.Name into the text "Name". For a lambda whose body is the
 * parameter itself, it returns the parameter's type name.
 */
using System;
using System.Linq.Expressions;


public static class ExpressionExtension
{
    public static string GetPropertyName<T, TKey>(this Expression<Func<T, TKey>> expr)
    {
        string propertyName = "";
        // A UnaryExpression appears when the member is converted, as in x => (object)x.Id, which
        // becomes Convert(x.Id). The member beneath it is read here, giving "Id". Any other body
        // shape falls through and returns "".
        if (expr.Body is UnaryExpression)
            propertyName = ((MemberExpression)((UnaryExpression)expr.Body).Operand).Member.Name;
        else if (expr.Body is MemberExpression)
            propertyName = ((MemberExpression)expr.Body).Member.Name;
        else if (expr.Body is ParameterExpression)
            propertyName = ((ParameterExpression)expr.Body).Type.Name;
        return propertyName;
    }
}
