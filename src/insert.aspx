<%@ Page Language="vb" AutoEventWireup="false" Codebehind="insert.aspx.vb" Inherits="beginAspnet.insert" %>
<html>
<head><meta http-equiv="Content-Type" content="text/html; charset=utf-8" /><title>スケジュールの登録</title>
<script type="text/javascript">
// 日付をカレンダーから選び txtDat へ
function disp() { document.getElementById('pick').showPicker(); }
</script>
</head>
<body>
<form id="Form1" method="post" runat="server">
<p><a href="index.aspx">カレンダーへ戻る</a></p>
<table>
<tr><td>タイトル</td><td><asp:TextBox id="txtTitle" runat="server" Width="300px" />
<asp:RequiredFieldValidator id="reqTitle" runat="server" ValidationGroup="sbm" ControlToValidate="txtTitle" ErrorMessage="タイトルを入力してください">*</asp:RequiredFieldValidator></td></tr>
<tr><td>分類</td><td><asp:DropDownList id="cmbCtg" runat="server" DataSource="<%# ds2 %>" DataMember="category" DataTextField="category" DataValueField="category" /></td></tr>
<tr><td>日付</td><td><asp:TextBox id="txtDat" runat="server" />
<asp:Image id="imgCal" runat="server" ImageUrl="cal.gif" AlternateText="カレンダー" Width="16px" Height="16px" BorderWidth="1px" style="cursor:pointer" />
<input type="date" id="pick" style="position:absolute;opacity:0;width:1px" onchange="document.getElementById('txtDat').value = this.value.replace(/-/g, '/')" />
<asp:RequiredFieldValidator id="reqDat" runat="server" ValidationGroup="sbm" ControlToValidate="txtDat" ErrorMessage="日付を入力してください">*</asp:RequiredFieldValidator>
<asp:RangeValidator id="rngDat" runat="server" ValidationGroup="sbm" ControlToValidate="txtDat" Type="Date" MinimumValue="2000/01/01" MaximumValue="2099/12/31" ErrorMessage="日付は 2000/01/01 から 2099/12/31 までです">*</asp:RangeValidator></td></tr>
<tr><td>時刻</td><td><asp:RadioButtonList id="rdoEvt" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
<asp:ListItem Selected="True">全日のイベント</asp:ListItem><asp:ListItem>時刻を指定</asp:ListItem></asp:RadioButtonList>
<asp:DropDownList id="cmbHour" runat="server">
<asp:ListItem>0</asp:ListItem><asp:ListItem>1</asp:ListItem><asp:ListItem>2</asp:ListItem><asp:ListItem>3</asp:ListItem><asp:ListItem>4</asp:ListItem><asp:ListItem>5</asp:ListItem><asp:ListItem>6</asp:ListItem><asp:ListItem>7</asp:ListItem><asp:ListItem>8</asp:ListItem><asp:ListItem>9</asp:ListItem><asp:ListItem>10</asp:ListItem><asp:ListItem>11</asp:ListItem><asp:ListItem>12</asp:ListItem><asp:ListItem>13</asp:ListItem><asp:ListItem>14</asp:ListItem><asp:ListItem>15</asp:ListItem><asp:ListItem>16</asp:ListItem><asp:ListItem>17</asp:ListItem><asp:ListItem>18</asp:ListItem><asp:ListItem>19</asp:ListItem><asp:ListItem>20</asp:ListItem><asp:ListItem>21</asp:ListItem><asp:ListItem>22</asp:ListItem><asp:ListItem>23</asp:ListItem>
</asp:DropDownList>時 <asp:DropDownList id="cmbMin" runat="server" />分</td></tr>
<tr><td>公開レベル</td><td><asp:RadioButtonList id="RdoPub" runat="server" RepeatDirection="Horizontal" RepeatLayout="Flow">
<asp:ListItem Selected="True">公開</asp:ListItem><asp:ListItem>時間のみ公開</asp:ListItem><asp:ListItem>非公開</asp:ListItem></asp:RadioButtonList></td></tr>
<tr><td>メモ</td><td><asp:TextBox id="txtMem" runat="server" TextMode="MultiLine" Width="300px" /></td></tr>
<tr><td>メールで知らせる</td><td><asp:CheckBoxList id="chkUsr" runat="server" RepeatDirection="Horizontal" DataSource="<%# ds1 %>" DataMember="usr" DataTextField="unam" DataValueField="email" /></td></tr>
</table>
<asp:Button id="btnSbm" runat="server" ValidationGroup="sbm" Text="登録" />
<asp:ValidationSummary id="valSum" runat="server" ValidationGroup="sbm" />
<asp:DataGrid id="objDg" runat="server" AutoGenerateColumns="False" DataKeyField="sid" AllowSorting="True" AllowPaging="True" PageSize="5">
<Columns>
<asp:BoundColumn DataField="title" HeaderText="タイトル" SortExpression="title" />
<asp:BoundColumn DataField="category" HeaderText="分類" SortExpression="category" ReadOnly="True" />
<asp:BoundColumn DataField="stime" HeaderText="時刻" SortExpression="stime" ReadOnly="True" />
<asp:BoundColumn DataField="memo" HeaderText="メモ" SortExpression="memo" />
<asp:BoundColumn DataField="publicLevel" HeaderText="公開レベル" SortExpression="publicLevel" ReadOnly="True" />
<asp:EditCommandColumn ButtonType="PushButton" EditText="編集" UpdateText="更新" CancelText="キャンセル" />
<asp:ButtonColumn ButtonType="PushButton" CommandName="Select" Text="選択" />
<asp:ButtonColumn ButtonType="PushButton" CommandName="Delete" Text="削除" />
</Columns>
</asp:DataGrid>
</form>
</body>
</html>
