' Defines four numbered enum members, each carrying Description text; numbering starts at 1, so
' the default value 0 names no member.
Imports System.ComponentModel

Public Enum DuLieu
    <Description("Làm việc")> LamViec = 1
    <Description("Báo cáo")> BaoCao = 2
    <Description("Hình ảnh")> HinhAnh = 3
    <Description("Lab Com")> LabCom = 4
End Enum
