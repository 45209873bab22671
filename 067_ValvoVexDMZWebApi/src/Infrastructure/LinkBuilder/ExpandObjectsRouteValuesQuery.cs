/*
 * Turns a link-expression argument into route values, flattening objects so that each scalar
 * property becomes its own value. The public override evaluates the argument at the parameter's
 * position. The private overload then walks the result: null gives no values, and a string or
 * value type maps to the parameter's name. Any other object recurses into each public property,
 * keyed by the property name alone, and AddToDict merges the nested results into one flat
 * dictionary.
 */
using Ploeh.Hyprlinkr;
using System;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Reflection;

namespace ValvoVex.DMZ.WebApi.Infrastructure.LinkBuilder
{
    public class ExpandObjectsRouteValuesQuery : ScalarRouteValuesQuery
    {
        public override IDictionary<string, object> GetParameterValues(MethodCallExpression methodCallExpression, ParameterInfo parameterInfo)
        {
            if (methodCallExpression == null)
            {
                throw new ArgumentNullException("methodCallExpression");
            }

            if (parameterInfo == null)
            {
                throw new ArgumentNullException("parameterInfo");
            }

            // Wrapping the argument in a lambda, compiling it and invoking it evaluates the
            // argument whatever its form: a constant, a captured variable or a call. This costs
            // one compile for every link built.
            var value = Expression.Lambda(methodCallExpression.Arguments[parameterInfo.Position]).Compile().DynamicInvoke();
            return GetParameterValues(parameterInfo.Name, value);
        }

        private static IDictionary<string, object> GetParameterValues(string name, object value)
        {
            var dict = new Dictionary<string, object>();
            if (value == null)
            {
                return dict;
            }

            var objType = value.GetType();

            // Strings are checked first because they are reference types, yet they must stay whole
            // rather than be split into their properties.
            if (value is string || objType.IsValueType)
            {
                dict.Add(name, value);
            }
            else
            {
                foreach (var propertyInfo in objType.GetProperties())
                {
                    var propertyName = propertyInfo.Name;
                    var propertyValue = propertyInfo.GetValue(value);

                    // Keys carry no prefix, so a property nested at any depth uses only its own
                    // name. An object with Id and Child.Id yields "Id" twice, and Add then throws
                    // ArgumentException.
                    AddToDict(dict, GetParameterValues(propertyName, propertyValue));
                }
            }

            return dict;
        }

        private static void AddToDict(IDictionary<string, object> dstDict, IDictionary<string, object> srcDict)
        {
            foreach (var key in srcDict.Keys)
            {
                dstDict.Add(key, srcDict[key]);
            }
        }
    }
}
