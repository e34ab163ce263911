namespace EsWeb.Utility.ESWebCore {
    //Chart.ChartType의 열거형 문서: http://msdn.microsoft.com/ko-KR/library/office/aa222880(v=office.11).aspx 

    public enum owcChartType
    {
        // 모양: 세로막대형, 가로 세로 비는 항상 1:1:1로 유지됩니다.
        chChartTypeColumnClustered = 0,
        /// <summary>
        /// Values follow the numbering of the OWC ChartType enumeration, not the grouping shown
        /// here. For example, the bar types (3 to 5) are numerically between the column and line
        /// types.
        /// </summary>
        chChartTypeColumnStacked = 1,
        chChartTypeColumnStacked100 = 2,

        // 모양: 선, 같은 축에서 두 개 이상의 계열을 비교합니다.
        chChartTypeLine = 6,
        /// <summary>
        /// Stacked line types use even numbers. Their marker variants, declared below, use the odd
        /// numbers between them.
        /// </summary>
        chChartTypeLineStacked = 8,
        chChartTypeLineStacked100 = 10,

        // 모양: 꺾은선형으로 각 계열이 강조됩니다.
        chChartTypeLineMarkers = 7,
        chChartTypeLineStackedMarkers = 9,
        chChartTypeLineStacked100Markers = 11,

        // 모양: 원형, 한 계열의 요소가 합계에서 차지하는 비율을 나타냅니다.
        chChartTypePie = 18,
        chChartTypePieExploded = 19,

        // 모양: 가로막대형, 각 항목의 비교를 강조합니다.
        chChartTypeBarClustered = 3,
        chChartTypeBarStacked = 4,
        chChartTypeBarStacked100 = 5,

        // 모양: 영역형, 합계에 대한 각 계열의 변화 비율 추이를 강조합니다.
        chChartTypeArea = 29,
        chChartTypeAreaStacked = 30,
        chChartTypeAreaStacked100 = 31,

        // 모양: 분산형, x축과 y축이 있습니다. 추세 곡선이 추상적이아 연속된 여러 데이터의 선행 값을 강조합니다.
        chChartTypeScatterMarkers = 21,
        chChartTypeScatterLineMarkers = 24,
        chChartTypeScatterLine = 25,
        chChartTypeScatterSmoothLineMarkers = 22,
        chChartTypeScatterSmoothLine = 23,

        // 모양: 주식형, 주식 값의 변동을 표현하며 상한가, 하한가가 있습니다.
        chChartTypeStockHLC = 39,
        chChartTypeStockOHLC = 40,

        // 모양: 도넛형
        chChartTypeDoughnut = 32,
        chChartTypeDoughnutExploded = 33,

        // 모양: 버블형, xy분산형의 한 형태로 볼 수 있습니다. 거품은 분산형의 한 점을 나타냅니다. 버블이 클수록 나타내는 값(보통 Z)이 크다.
        chChartTypeBubble = 27,

        // 모양: 방사형
        chChartTypeRadarLine = 34,

        // 모양: 방사형(표식)
        chChartTypeRadarLineMarkers = 35,

        /// <summary>
        /// chChartTypeTree and chChartSunBurst have no explanatory comment like the other groups.
        /// They continue the numbering after the radar values (34, 35).
        /// </summary>
        chChartTypeTree = 36,

        chChartSunBurst = 37
    };
}
