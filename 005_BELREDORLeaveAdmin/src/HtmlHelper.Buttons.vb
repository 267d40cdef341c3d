' Moved here from 001 HtmlHelperCalendarSettings.vb, so that the leave page (GetStyles) and the
' calendar settings page share one copy.
Imports System.Xml.Linq

Partial Public Class HtmlHelper

  ''' <summary>
  ''' Each popover arrow is two stacked border triangles. The outer one is 11px in translucent grey,
  ''' and its ::after is 10px in white set 1px inside it, which leaves a 1px grey edge that
  ''' continues the popover's border. For .top the outer arrow hangs at bottom -11px and the inner
  ''' at bottom 1px within it. At z-index 1060 the popover sits above rome's picker (1000), the
  ''' follower list (1001) and its rail (1002).
  ''' </summary>
  Public Shared Function GetContextPopupCSS() As Object
    ' The second .popover rule further down wins over the first at equal specificity, so popover
    ' text is 12px, not 14px. #au_leavemenu in GetMainCSS widens .popover-content from 120px to
    ' auto.
    Dim strCSS As XElement = <css>
/* Popover */
.popover-container {
float: left;
position: relative;
}
.popover-container.right {
float: right;
}
.popover {
padding: 1px;
border-radius: 6px;
border: 1px solid rgba(0, 0, 0, 0.2);
border-image: none;
left: 0px;
top: 0px;
text-transform: none;
line-height: 1.4285;
letter-spacing: normal;
font-size: 14px;
font-style: normal;
font-weight: 400;
text-decoration: none;
word-spacing: normal;
display: none;
white-space: normal;
position: absolute;
z-index: 1060;
-ms-word-break: normal;
-ms-word-wrap: normal;
max-width: 276px;
box-shadow: 0px 5px 10px rgba(0,0,0,0.2);
text-shadow: none;
background-clip: padding-box;
background-color: rgb(255, 255, 255);
}
.popover-container.right .popover {
left: auto;
right: 0px;
}
.popover.top {
margin-top: -10px;
}
.popover.right {
margin-left: 10px;
}
.popover.bottom {
margin-top: 10px;
}
.popover.left {
margin-left: -10px;
}
.popover > .arrow {
border-style: solid;
border-color: transparent;
width: 0px;
height: 0px;
display: block;
position: absolute;
}
.popover > .arrow::after {
border-style: solid;
border-color: transparent;
width: 0px;
height: 0px;
display: block;
position: absolute;
}
.popover > .arrow {
border-width: 11px;
}
.popover > .arrow::after {
border-width: 10px;
content: "";
}
.popover.top > .arrow {
left: 50%;
bottom: -11px;
margin-left: -11px;
border-top-color: rgba(0, 0, 0, 0.25);
border-bottom-width: 0px;
}
.popover.top > .arrow::after {
bottom: 1px;
margin-left: -10px;
border-top-color: rgb(255, 255, 255);
border-bottom-width: 0px;
content: " ";
}
.popover.right > .arrow {
left: -11px;
top: 50%;
margin-top: -11px;
border-right-color: rgba(0, 0, 0, 0.25);
border-left-width: 0px;
}
.popover.right > .arrow::after {
left: 1px;
bottom: -10px;
border-right-color: rgb(255, 255, 255);
border-left-width: 0px;
content: " ";
}
.popover.bottom > .arrow {
left: 50%;
top: -11px;
margin-left: -11px;
border-bottom-color: rgba(0, 0, 0, 0.25);
border-top-width: 0px;
}
.popover.bottom > .arrow::after {
top: 1px;
margin-left: -10px;
border-bottom-color: rgb(255, 255, 255);
border-top-width: 0px;
content: " ";
}
.popover.left > .arrow {
top: 50%;
right: -11px;
margin-top: -11px;
border-left-color: rgba(0, 0, 0, 0.25);
border-right-width: 0px;
}
.popover.left > .arrow::after {
right: 1px;
bottom: -10px;
border-left-color: rgb(255, 255, 255);
border-right-width: 0px;
content: " ";
}
.popover {
right: auto;
font-size: 12px;
cursor: auto;
}
.popover-content {
white-space: nowrap;
overflow-x: hidden;
overflow-y: auto;
max-height: 200px;
width: 120px;
}
.popover-item {
padding: 5px 10px !important;
position: relative;
float:none !important;
color:rgb(67, 70, 81);
}
.popover-item a{
color: #7B7B7B;
text-decoration:none;
cursor:pointer;
}
.popover-item.active,.popover-item.active a{
background-color:#428bca;
color:#ffffff;
}
.popover-item:hover{
background-color: #E6E6E6;
}
.popover-item:hover {
background-color: #E6E6E6;
}
.popover-item.no-hover:hover {
background-color: #ffffff;
}
.popover-item.active:hover{
background-color:#428bca;
}
/* End Popover */
           </css>
    Return strCSS.Value
  End Function
  Public Shared Function GetButtonCSS() As String
    ' .btn-success, .btn-danger and .btn-secondary each come after .btn with their own zero-size
    ' focus shadow. At equal specificity that replaces the 3px ring of .btn:focus, so those
    ' buttons show focus only through the darker background.
    Dim strCSS As XElement = <style>
.btn {
padding: 3px;
border-radius: 0;
border: 1px solid transparent;
transition: 0.15s ease-in-out;
border-image: none;
text-align: center;
line-height: 1.25;
font-size: 12px;
font-weight: normal;
vertical-align: middle;
display: inline-block;
white-space: nowrap;
cursor: pointer;
-ms-user-select: none;
-webkit-user-select: none;
-moz-user-select: none;
user-select: none;
}
.btn:focus {
text-decoration: none;
}
.btn:hover {
text-decoration: none;
}
.btn:focus {
outline: 0px;
box-shadow: 0px 0px 0px 3px rgba(0,123,255,0.25);
}
.btn.focus {
outline: 0px;
box-shadow: 0px 0px 0px 3px rgba(0,123,255,0.25);
}
.btn:active {
background-image: none;
}
.btn.active {
background-image: none;
}
.btn-success {
border-color: #28a745;
color: rgb(255, 255, 255);
background-color: #28a745;
user-select: none;
}
.btn-success:hover {
border-color: #218838;
color: rgb(255, 255, 255);
background-color: #218838;
}
.btn-success:focus {
box-shadow: 0px 0px 0px 0px rgba(40,167,69,0.5);
background-color: rgb(33, 136, 56);
}
.btn-success.focus {
box-shadow: 0px 0px 0px 0px rgba(40,167,69,0.5);
}
.btn-success.disabled {
border-color: rgb(40, 167, 69);
cursor: not-allowed;
background-color: rgb(40, 167, 69);
}
:disabled.btn-success {
border-color: rgb(40, 167, 69);
cursor: not-allowed;
background-color: rgb(40, 167, 69);
}
.btn-success:active {
border-color: none;
background-image: none;
background-color: rgb(33, 136, 56);
}
.btn-success.active {
border-color: rgb(30, 126, 52);
background-image: none;
background-color: rgb(33, 136, 56);
}
.btn-danger {
color: #fff;
background-color: #dc3545;
border-color: #dc3545;
}
.btn-danger:hover {
color: #fff;
background-color: #c82333;
border-color: #bd2130;
}
.btn-danger:focus, .btn-danger.focus {
box-shadow: 0 0 0 0 rgba(220, 53, 69, 0.5);
background-color: #c82333;
}
.btn-danger.disabled, .btn-danger:disabled {
background-color: #dc3545;
border-color: #dc3545;
}
.btn-danger:active, .btn-danger.active{
color: #fff;
background-color: #bd2130;
border-color: #b21f2d;
box-shadow: 0 0 0 0 rgba(220, 53, 69, 0.5);
}
/*** btn-secondary ***/
.btn-secondary {
color: #fff;
background-color: #6c757d;
border-color: #6c757d;
}
.btn-secondary:hover {
color: #fff;
background-color: #5a6268;
border-color: #545b62;
}
.btn-secondary:focus, .btn-secondary.focus {
box-shadow: 0 0 0 0 rgba(108, 117, 125, 0.5);
background-color: #5a6268;
}
.btn-secondary.disabled, .btn-secondary:disabled {
color: #fff;
background-color: #6c757d;
border-color: #6c757d;
}
.btn-secondary:active, .btn-secondary.active {
color: #fff;
background-color: #545b62;
border-color: #4e555b;
box-shadow: 0 0 0 0 rgba(108, 117, 125, 0.5);
}
/*** end btn-secondary ***/
.btn-xs {
padding: 5px 25px;
border-radius: 0px;
line-height: 1.5;
font-size: 12px;
}
  </style>
    Return strCSS.Value
  End Function

End Class
