namespace EsWeb.Models {
public partial class WpsRules {}
public partial class QryFldLinkParam {}
public partial class DataCond {}
public partial class ESCalculator {}
}
