/// <summary>
/// Input kinds, where hidden and locked take negative values, general is zero, and later members
/// count up to infoCollection at 15.
/// </summary>
public enum CESEnum_InputDsType
     {
         hidden   = -2,
         locked   = -1,
         general,
         dropdown,
         tree,
         list,
         dynamic,
         qrEncode,
         qrcode,
         gps,
         img,
         file,
         location,
         address,
         position,
         signature,
         files,
         infoCollection
    }; 
