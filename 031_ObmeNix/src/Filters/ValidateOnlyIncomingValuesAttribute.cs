using System.Linq;
using System.Web.Mvc;

namespace ObmeNix.Filters
{
    public class ValidateOnlyIncomingValuesAttribute : ActionFilterAttribute
    {
        public override void OnActionExecuting(ActionExecutingContext filterContext)
        {
            // get reference to the ViewData ModelState and valueProvider
            var modelState = filterContext.Controller.ViewData.ModelState;
            var valueProvider = filterContext.Controller.ValueProvider;

            // find keys that don't have a corresponding ValueProviderResult
            var keysWithNoIncomingValue = modelState.Keys.Where(x => !valueProvider.ContainsPrefix(x));

            // remove validation errors for problem keys
            foreach (var key in keysWithNoIncomingValue)
            {
                modelState[key].Errors.Clear();
            }
        }
    }
}
