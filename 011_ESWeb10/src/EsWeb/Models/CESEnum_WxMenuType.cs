namespace EsWeb.Models
{
    //view,scancode_push,scancode_waitmsg,pic_sysphoto,pic_photo_or_album,pic_weixin,location_select
    
    public enum CESEnum_WxMenuType
    {
        /// <summary>
        /// 含子菜单 
        /// </summary>
        hasSub =0,

        /// <summary>
        /// 点击按钮
        /// </summary>
        click = 1,

        /// <summary>
        /// 跳转到URL界面
        /// </summary>
        view = 2, 

        /// <summary>
        /// 弹出扫码界面(不等待扫图)
        /// </summary>
        scancode_push = 3, 

        /// <summary>
        /// 弹出扫码界面(等待扫图返回)
        /// </summary>
        scancode_waitmsg = 4,

        /// <summary>
        /// 弹出系统拍照
        /// </summary>
        pic_sysphoto = 5,

        /// <summary>
        ///  弹出系统拍照和相册
        /// </summary>
        pic_photo_or_album = 6, 

        /// <summary>
        /// 微信相册中选择照片
        /// </summary>
        pic_weixin = 7,

        /// <summary>
        /// 位置选择
        /// </summary>
        location_select = 8 
    }

    
}
