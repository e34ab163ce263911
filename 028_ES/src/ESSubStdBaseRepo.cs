/// <summary>
/// Helper repository of ESStdOCRRepo for the standard's base rows; it joins the OCR repository's
/// connection (JoinTrans) so that both work in one transaction.
/// </summary>
public class ESSubStdBaseRepo : BOSet
{
}
