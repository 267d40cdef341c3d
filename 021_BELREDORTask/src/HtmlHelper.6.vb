' Returns CSS and JavaScript text for hosted HTML pages: a submit-approval form with a comments
' box and save button, a sign-in panel, and a script that draws animated SVG ring charts. The
' scripts call back into the host through window.external (SaveTaskSubmitApproval, Login,
' OTSignout, DebugPrint). Their other functions, such as updatestatus, showloadicon,
' togglesavebuttonenabled and showtaskscreen, restore or switch the page after such a call.
' Scripts and styles reach page elements only by fixed ids and class names, so the page markup
' must use the same ones. EmbedImageToSourcePath turns image resources into file URIs that the
' login script can point img elements at.
Imports System.IO
Imports BELREDOR.Common

Partial Public Class HtmlHelper

  ''' <summary>
  ''' Base layout for the submit-approval page: 140px floated captions beside full-width inputs, a
  ''' blue bottom border on the row holding focus (.input-row.active), a red #status line, and a
  ''' .load spinner that stays hidden until the script sets its display.
  ''' </summary>
  Private Shared Function GetTaskSubmitApproalCSS() As String
    ' The XML literal's Value is its inner text, so the CSS braces and quotes need no escaping
    ' here.
    Return <css>
*{
font-family:'Segoe UI' !important;
}
body {
background: #ffffff;
font-family: Segoe UI;
font-size:13px;
overflow-y: auto;
overflow-x: hidden;
margin: 0px 0px;
padding:10px;
}
[contenteditable] {
outline: 0px solid transparent;
}
.input-row {
clear: left;
margin-bottom: 10px;
float: left;
width:100%;
}
.input-row.active {
border-bottom: 1px solid #1A88CE;
}
.caption {
width: 140px;
padding-right: 5px;
float: left;
}
.caption-bold {
font-weight: 600;
}
.form-control2 {
display: inline-block;
width: 100%;
padding: 6px 12px;
border: 1px solid #ccc;
border-radius: 4px;
margin: 5px 0px;
}
.text-input {
background: none !important;
border: 1px solid rgb(204, 204, 204);
border-image: none;
color: rgb(0, 0, 0);
position: relative;
z-index: 10;
padding: 5px 10px;
border: currentColor !important;
border-image: none !important;
width:100%;
margin-top:5px;
}
.text-area{
overflow:auto;
line-height:18px;
}
.text-area-description{
word-wrap:break-word;
min-height:115px;
}
.buttons {
clear: left;
margin-top: 10px;
text-align:right;
width:100%;
margin-right:10px;
}
.b-border{
border-bottom:1px solid #ddd;
}
.load{
vertical-align: middle;
display: none;
}
#status{
color: red;
font-size: 12px;
padding-right:10px;
}
.nomargin{
margin:0px;
}
.info{
color:gray;
padding-top:2px;
font-size:12px;
}
.row {
display: table;
width: 100%;
padding: 6px 0;
}
.row:first-child {
border-top: none;
}
.label {
display: table-cell;
width: 80px;
}
.value {
display: table-cell;
font-weight: 600;
}
</css>.Value
  End Function
  ''' <summary>
  ''' Full light-theme stylesheet for the submit-approval page.
  ''' </summary>
  Public Shared Function GetTaskSubmitApproalStyles() As String
    ' Order matters: the reset comes first so that page rules and button styles override it when
    ' selectors have equal specificity.
    Return GetResetCSS() + vbCrLf + GetTaskSubmitApproalCSS() + vbCrLf + GetButtonStyles()
  End Function
  ''' <summary>
  ''' Dark-theme overrides for the submit-approval page. Every rule is scoped to body.dark-theme, so
  ''' it applies only once setbodyclassname('dark-theme') has set the body class.
  ''' </summary>
  Public Shared Function GetTaskSubmitApproalThemeCss() As String
    ' Background is taken from column 0 of the currently selected row of the template colour table
    ' and converted to a CSS value by FromColor.
    Dim back_color As String = FromColor(TEMPLATE_COLORS(TEMPLATE_COLOR_INDEX, 0))
    Dim fore_color As String = FromColor(HEADER_FORE_COLOR)
    ' The embedded expressions put the two colour strings straight into the CSS text.
    Return <style>
body.dark-theme {
background:<%= back_color %>;
color:<%= fore_color %>;
}
body.dark-theme .b-border{
border-bottom-color:#404040;
}
body.dark-theme .input-row.active {
border-bottom: 1px solid #318CE7;
}
body.dark-theme  .row-header {
background-color: #1E1E1E;
}
body.dark-theme .text-input{
color: #ffffff;
}
</style>.Value
  End Function
  ''' <summary>
  ''' Page script for the submit-approval form. savetasksubmitapproval clears the status line, shows
  ''' the spinner and disables btnsave before it passes the comments div's innerText to the host.
  ''' Nothing here re-enables the button or hides the spinner afterwards; that takes later calls to
  ''' togglesavebuttonenabled(1) and showloadicon(0). Exceptions are sent to the host's DebugPrint
  ''' and are not shown to the user. loadtasksubmitapproval assigns the title through innerHTML, so
  ''' any markup in the title is rendered.
  ''' </summary>
  Public Shared Function GetTaskSubmitApproalJS() As String
    ' CDATA keeps the < and & characters in the script from being read as XML. onfocusctrl adds
    ' 'active' to the parent row only if it is missing. onblurctrl strips every 'active'
    ' occurrence. dblclickfocus sets focus from a short timer, after the current event finishes.
    ' Pressing Tab (keyCode 9) inside txtcomments moves focus to btnsave and cancels the default
    ' action. For any other element id no target is found and Tab behaves normally.
    Return <js><![CDATA[
function setbodyclassname(classname){
  document.body.className = classname;
}
function commentsfocus(){
  var txtcomments = document.getElementById("txtcomments");
	txtcomments.focus();
}
function onfocusctrl(that) {
  var el = that.parentElement;
  if (el) {
    if (el.className.indexOf('active') == -1) {
      el.className = el.className + ' active';
    }
  }
}
function onblurctrl(that) {
  var el = that.parentElement;
  if (el) {
    that.parentElement.className = that.parentElement.className.replace(/active/g, '');
  }
}
function dblclickfocus(that) {
  that.parentElement.className = that.parentElement.className + ' active';
  setTimeout(function () {
    that.focus();
  }, 2);
}
function savetasksubmitapproval(that) {
  try {
    var txtcomments = document.getElementById('txtcomments');
    /*if (txtcomments.innerText == '') {
      updatestatus('Comments is required!');
      txtname.focus();
      return;
    }*/
    updatestatus('');
    showloadicon(1);
    togglesavebuttonenabled(0);
    window.external.SaveTaskSubmitApproval(txtcomments.innerText);
  }
  catch (err) {
    window.external.DebugPrint(err);
  }
}
function loadtasksubmitapproval(title) {
  var lbltitle = document.getElementById('task-title');

  lbltitle.innerHTML = title;
}
function updatestatus(msg) {
  var status = document.getElementById('status');
  status.innerHTML = msg;
}
function showloadicon(val) {
  var img = document.getElementById('imgload');
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
function showdeleteicon(val) {
  var img = document.getElementById('imgdelete');
  if (val == 1) {
    img.style.display = 'inline';
  } else {
    img.style.display = 'none';
  }
}
function togglesavebuttonenabled(val) {
  var btn = document.getElementById('btnsave');
  if (val == 0) {
    btn.disabled = true;
    btn.className += ' disabled';
  } else {
    btn.disabled = false;
    btn.className = btn.className.replace(/disabled/g, '');
  }
}
function oncotenteditabledivkeydown(that, eve) {
  var keypressed = eve.keyCode || eve.which;
  switch (keypressed) {
    case 9:
      var ele;
      switch (that.id) {
        case "txtcomments":
          ele = document.getElementById('btnsave');
          break;
      }
      if (ele) {
        eve.preventDefault();
        ele.focus();
      }
      break;
  }
}

]]></js>.Value
  End Function

  ''' <summary>
  ''' Ring-chart script. The wrapper exports Circles through CommonJS or AMD when present, or
  ''' otherwise as a global. The constructor returns early if the element id is missing. _value
  ''' starts at a tiny non-zero number so that the first update(0) is not skipped by the equality
  ''' check and the ring gets drawn. update clamps the value to 0..maxValue. With a duration it
  ''' steps the percentage by delta = 1 + fractional part of the new percentage. For example, 0 to
  ''' 50 over 500ms gives 50 steps of 10ms, and the last frame always snaps to the exact target.
  ''' </summary>
  Private Shared Function GetPercentageCircleJS()
    ' Angles start at -90° (top) and span 2π clockwise. For example, 25% ends at angle 0. The span
    ' π/2 is under π, so the large-arc flag is 0; at 75% the span is 3π/2 and the flag is 1. The
    ' end angle is pulled back by 0.001 rad because an SVG arc whose end point equals its start
    ' draws nothing, which would blank a full ring. The drawing radius is radius minus half the
    ' stroke width, so radius 40 with width 10 gives an 80px box and an arc at radius 35. Path 0
    ' is the closed background ring; path 1 is the open value arc moved by _setPercentage.
    Return <js><![CDATA[
// circles
// copyright Pat Sample
// https://github.com/lugolabs/circles

/*
  Lightwheight JavaScript library that generates circular graphs in SVG.

  Call Circles.create(options) with the following options:

    id         - the DOM element that will hold the graph
    radius     - the radius of the circles
    width      - the width of the ring (optional, has value 10, if not specified)
    value      - init value of the circle (optional, defaults to 0)
    maxValue   - maximum value of the circle (optional, defaults to 100)
    text       - the text to display at the centre of the graph (optional, the current "htmlified" value will be shown if not specified)
                 if `null` or an empty string, no text will be displayed
                 can also be a function: the returned value will be the displayed text
                     ex1. function(currentValue) {
                              return '$'+currentValue;
                          }
                     ex2.  function() {
                               return this.getPercent() + '%';
                           }
    colors     - an array of colors, with the first item coloring the full circle
                 (optional, it will be `['#EEE', '#F00']` if not specified)
    duration   - value in ms of animation duration; (optional, defaults to 500);
                 if 0 or `null` is passed, the animation will not run
    wrpClass     - class name to apply on the generated element wrapping the whole circle.
    textClass:   - class name to apply on the generated element wrapping the text content.

    API:
      updateRadius(radius) - regenerates the circle with the given radius (see spec/responsive.html for an example hot to create a responsive circle)
      updateWidth(width) - regenerates the circle with the given stroke width
      updateColors(colors) - change colors used to draw the circle
      update(value, duration) - update value of circle. If value is set to true, force the update of displaying
      getPercent() - returns the percentage value of the circle, based on its current value and its max value
      getValue() - returns the value of the circle
      getMaxValue() - returns the max value of the circle
       getValueFromPercent(percentage) - returns the corresponding value of the circle based on its max value and given percentage
       htmlifyNumber(number, integerPartClass, decimalPartClass) - returned HTML representation of given number with given classes names applied on tags

*/

(function(root, factory) {
  if(typeof exports === 'object') {
    module.exports = factory();
  }
  else if(typeof define === 'function' && define.amd) {
    define([], factory);
  }
  else {
    root.Circles = factory();
  }


}(this, function() {

  "use strict";

  var requestAnimFrame = window.requestAnimationFrame       ||
                     window.webkitRequestAnimationFrame ||
                     window.mozRequestAnimationFrame    ||
                     window.oRequestAnimationFrame      ||
                     window.msRequestAnimationFrame     ||
                     function (callback) {
                       setTimeout(callback, 1000 / 60);
                     },

  Circles = function(options) {
    var elId = options.id;
    this._el = document.getElementById(elId);

    if (this._el === null) return;

    this._radius         = options.radius || 10;
    this._duration       = options.duration === undefined ? 500 : options.duration;

    this._value          = 0.0000001;
    this._maxValue       = options.maxValue || 100;

    this._text           = options.text === undefined ? function(value){return this.htmlifyNumber(value);} : options.text;
    this._strokeWidth    = options.width  || 10;
    this._colors         = options.colors || ['#EEE', '#F00'];
    this._svg            = null;
    this._movingPath     = null;
    this._wrapContainer  = null;
    this._textContainer  = null;

    this._wrpClass       = options.wrpClass || 'circles-wrp';
    this._textClass      = options.textClass || 'circles-text';

    this._valClass       = options.valueStrokeClass || 'circles-valueStroke';
    this._maxValClass    = options.maxValueStrokeClass || 'circles-maxValueStroke';

    this._styleWrapper   = options.styleWrapper === false ? false : true;
    this._styleText      = options.styleText === false ? false : true;

    var endAngleRad      = Math.PI / 180 * 270;
    this._start          = -Math.PI / 180 * 90;
    this._startPrecise   = this._precise(this._start);
    this._circ           = endAngleRad - this._start;

    this._generate().update(options.value || 0);
  };

  Circles.prototype = {
    VERSION: '0.0.6',

    _generate: function() {

      this._svgSize        = this._radius * 2;
      this._radiusAdjusted = this._radius - (this._strokeWidth / 2);

      this._generateSvg()._generateText()._generateWrapper();

      this._el.innerHTML = '';
      this._el.appendChild(this._wrapContainer);

      return this;
    },

    _setPercentage: function(percentage) {
      this._movingPath.setAttribute('d', this._calculatePath(percentage, true));
      this._textContainer.innerHTML	=	this._getText(this.getValueFromPercent(percentage));
    },

    _generateWrapper: function() {
      this._wrapContainer	=	document.createElement('div');
      this._wrapContainer.className = this._wrpClass;

      if (this._styleWrapper) {
        this._wrapContainer.style.position	=	'relative';
        this._wrapContainer.style.display	=	'inline-block';
      }

      this._wrapContainer.appendChild(this._svg);
      this._wrapContainer.appendChild(this._textContainer);

      return this;
    },

    _generateText: function() {

      this._textContainer = document.createElement('div');
      this._textContainer.className = this._textClass;

      if (this._styleText) {
        var style	=	{
          position:   'absolute',
          top:        0,
          left:       0,
          textAlign:  'center',
          width:      '100%',
          fontSize:   (this._radius * .7) + 'px',
          height:     this._svgSize + 'px',
          lineHeight: this._svgSize + 'px'
        };

        for(var prop in style) {
          this._textContainer.style[prop]	=	style[prop];
        }
      }

      this._textContainer.innerHTML	=	this._getText(0);
      return this;
    },

    _getText: function(value) {
      if (!this._text) return '';

      if (value === undefined) value = this._value;

      value = parseFloat(value.toFixed(2));

      return typeof this._text === 'function' ? this._text.call(this, value) : this._text;
    },

    _generateSvg: function() {

      this._svg = document.createElementNS('http://www.w3.org/2000/svg', 'svg');
      this._svg.setAttribute('xmlns', 'http://www.w3.org/2000/svg');
      this._svg.setAttribute('width', this._svgSize);
      this._svg.setAttribute('height', this._svgSize);

      this._generatePath(100, false, this._colors[0], this._maxValClass)._generatePath(1, true, this._colors[1], this._valClass);

      this._movingPath = this._svg.getElementsByTagName('path')[1];

      return this;
    },

    _generatePath: function(percentage, open, color, pathClass) {
      var path = document.createElementNS('http://www.w3.org/2000/svg', 'path');
      path.setAttribute('fill', 'transparent');
      path.setAttribute('stroke', color);
      path.setAttribute('stroke-width', this._strokeWidth);
      path.setAttribute('d',  this._calculatePath(percentage, open));
      path.setAttribute('class', pathClass);

      this._svg.appendChild(path);

      return this;
    },

    _calculatePath: function(percentage, open) {
      var end      = this._start + ((percentage / 100) * this._circ),
        endPrecise = this._precise(end);
      return this._arc(endPrecise, open);
    },

    _arc: function(end, open) {
      var endAdjusted = end - 0.001,
        longArc       = end - this._startPrecise < Math.PI ? 0 : 1;

      return [
        'M',
        this._radius + this._radiusAdjusted * Math.cos(this._startPrecise),
        this._radius + this._radiusAdjusted * Math.sin(this._startPrecise),
        'A', // arcTo
        this._radiusAdjusted, // x radius
        this._radiusAdjusted, // y radius
        0, // slanting
        longArc, // long or short arc
        1, // clockwise
        this._radius + this._radiusAdjusted * Math.cos(endAdjusted),
        this._radius + this._radiusAdjusted * Math.sin(endAdjusted),
        open ? '' : 'Z' // close
      ].join(' ');
    },

    _precise: function(value) {
      return Math.round(value * 1000) / 1000;
    },

    /*== Public methods ==*/

    htmlifyNumber: function(number, integerPartClass, decimalPartClass) {

      integerPartClass = integerPartClass || 'circles-integer';
      decimalPartClass = decimalPartClass || 'circles-decimals';

      var parts = (number + '').split('.'),
          html  = '<span class="' + integerPartClass + '">' + parts[0]+'</span>';

      if (parts.length > 1) {
              html += '.<span class="' + decimalPartClass + '">' + parts[1].substring(0, 2) + '</span>';
          }
      return html;
    },

    updateRadius: function(radius) {
      this._radius = radius;

      return this._generate().update(true);
    },

    updateWidth: function(width) {
      this._strokeWidth = width;

      return this._generate().update(true);
    },

    updateColors: function(colors) {
      this._colors = colors;

      var paths = this._svg.getElementsByTagName('path');

      paths[0].setAttribute('stroke', colors[0]);
      paths[1].setAttribute('stroke', colors[1]);

      return this;
    },

    getPercent: function() {
      return (this._value * 100) / this._maxValue;
    },

    getValueFromPercent: function(percentage) {
      return (this._maxValue * percentage) / 100;
    },

    getValue: function()
    {
      return this._value;
    },

    getMaxValue: function()
    {
      return this._maxValue;
    },

    update: function(value, duration) {
      if (value === true) {//Force update with current value
        this._setPercentage(this.getPercent());
        return this;
      }

      if (this._value == value || isNaN(value)) return this;
      if (duration === undefined) duration = this._duration;

      var self          = this,
          oldPercentage = self.getPercent(),
          delta         = 1,
          newPercentage, isGreater, steps, stepDuration;

      this._value = Math.min(this._maxValue, Math.max(0, value));

      if (!duration) {//No duration, we can't skip the animation
        this._setPercentage(this.getPercent());
        return this;
      }

      newPercentage   = self.getPercent();
      isGreater       = newPercentage > oldPercentage;

      delta           += newPercentage % 1; //If new percentage is not an integer, we add the decimal part to the delta
      steps           = Math.floor(Math.abs(newPercentage - oldPercentage) / delta);
      stepDuration    = duration / steps;


      (function animate(lastFrame) {
        if (isGreater)
         oldPercentage += delta;
        else
         oldPercentage -= delta;

        if ((isGreater && oldPercentage >= newPercentage) || (!isGreater && oldPercentage <= newPercentage))
        {
          requestAnimFrame(function(){ self._setPercentage(newPercentage); });
          return;
        }

        requestAnimFrame(function() { self._setPercentage(oldPercentage); });

        var now     = Date.now(),
          deltaTime = now - lastFrame;

        if (deltaTime >= stepDuration) {
          animate(now);
        } else {
          setTimeout(function() {
            animate(Date.now());
          }, stepDuration - deltaTime);
        }

      })(Date.now());

      return this;
    }
  };

  Circles.create = function(options) {
    return new Circles(options);
  };

  return Circles;
}));

    ]]></js>.Value
  End Function

  ''' <summary>
  ''' Sign-in panel styles, all scoped under .login-container. #status.alert and button.disabled
  ''' match the class names that updatestatus and signin assign from script.
  ''' </summary>
  Private Shared Function GetLoginCss()
    ' The login spinner (.load) starts hidden; toggleloginloadingimg switches it to inline-block.
    Return <css>
.login-container input[type=text], .login-container input[type=password] {
width: 100%;
height: 100%;
padding-left: 10px;
background-color: #F1F1F1;
color: #505050;
border: none;
border-width: 0;
box-shadow: none;
box-sizing: border-box;
display:block;
}
.login-container input[type=text], .login-container input[type=password]:focus {
border: none;
border-width: 0;
box-shadow: none;
}
.login-container .botton-row{
float: right;
}
.login-container button {
background-color: #428BCA;
color: white;
height: 30px;
border: none;
cursor: pointer;
width: 70px;
}
.login-container button.alert{
background-color: #d9534f;
}
.login-container button.disabled{
cursor: not-allowed;
}
.login-container {
padding: 15px;
}
.login-container .row{
height: 32px;
margin-bottom:20px;
}
.login-container .tasktitle {
color: #696969;
font-size: 14.25pt;
height: 40px;
}
.tasktitle img.back{
vertical-align:middle;
padding-right:10px;
cursor:pointer;
}
.login-container .left-color {
border-left: 5px solid #428BCA;
}
.login-container #status{
font-size:12px;
color:#696969;
}
.login-container #status.alert {
color:red;
}
.login-container .load{
padding-right:10px;
vertical-align:middle;
display:none;
}
           </css>.Value
  End Function
  ''' <summary>
  ''' Sign-in panel script. signin first runs validate, which lists the empty fields and trims the
  ''' trailing ", ". Both empty gives "User Name, Password"; because that contains a comma it
  ''' becomes "… are required!". Password alone gives "Password is required!". A valid form disables
  ''' btnsignin, shows the spinner and passes both values to the host's Login. Pressing Enter
  ''' (keyCode 13) in a field does the same. showloginscreen clears the password and re-enables the
  ''' button, and showtaskscreen swaps the two containers.
  ''' </summary>
  Private Shared Function GetLoginJS()
    ' Writes the back-arrow image to the temp folder and gets its file URI. Apostrophes are
    ' escaped because the URI is placed inside a single-quoted JavaScript string, where a bare '
    ' would end the literal.
    Dim backimg As String = EmbedImageToSourcePath(My.Resources.arrow_back3, "arrow_back.png").Replace("'", "\'")
    ' Hover variant, swapped in by mouseoverarrowbackimage and swapped back on mouseout.
    Dim backbluebimg As String = EmbedImageToSourcePath(My.Resources.arrow_back3_blue, "arrow_back_blue.png").Replace("'", "\'")
    ' The two image URIs become global script variables. The rest of the script goes in through a
    ' nested CDATA expression so that its < and & characters are copied literally. setotaccount
    ' treats any uid above 0 as signed in: it shows the name and the sign-out link and hides
    ' sign-in. Otherwise it restores the default label.
    Return <js>
                   var arrowbacksrc = '<%= backimg %>';
            var arrowbackbluesrc = '<%= backbluebimg %>';
             <%= _
<![CDATA[
              
function otsignout() {
  window.external.OTSignout();
}
function otsignin() {
  showloginscreen();
}
function setotaccount(uid, name) {
  var par = getElementsByClassName(document, 'ot-account')[0];
  var oname = getElementsByClassName(par, 'ot-name')[0];
  var osignin = getElementsByClassName(par, 'signin')[0];
  var osignout = getElementsByClassName(par, 'signout')[0];
  var orefresh = getElementsByClassName(par, 'refresh')[0];
  if (uid > 0) {
    oname.innerHTML = name;
    osignin.style.display = 'none';
    osignout.style.display = 'inline';
    //orefresh.style.display = 'inline';
  } else {
    oname.innerHTML = 'Output Time';
    osignin.style.display = 'inline';
    osignout.style.display = 'none';
    //orefresh.style.display = 'none';
  }
}
function setloginname(name) {
  document.getElementById('uname').value= name;
  document.getElementById('passw').value = '';
}
function validate() {
  var isvalid = true;
  var uname = document.getElementById('uname').value;
  var passw = document.getElementById('passw').value;
  var error = '';

  updatestatus('','');
  if (uname == '') {
    error = 'User Name, ';
  }
  if (passw == '') {
    error += 'Password, ';
  }
  if (error != '') {
    error = error.substring(0, error.length - 2);
    if (error.indexOf(',') > 0) {
      error += ' are required!';
    } else {
      error += ' is required!';
    }
    isvalid = false;
    updatestatus(error, 'alert');
  }
  return isvalid;
}
function updatestatus(msg, css) {
  var status = document.getElementById('status');
  status.innerHTML = msg;
  status.className = css;
}
function toggleloginloadingimg(val) {
  var load = document.getElementById('load');
  if (val == 1) {
    load.style.display = 'inline-block';
  } else {
    load.style.display = 'none';
  }
}
function signin() {
  if (!validate()) return;
  var btn = document.getElementById('btnsignin');
  var uname = document.getElementById('uname').value;
  var passw = document.getElementById('passw').value;
  btn.disabled=true;
  btn.className = 'disabled';
  toggleloginloadingimg(1);
  window.external.Login(uname, passw);
}
function mouseoverarrowbackimage(that){
 that.src = arrowbackbluesrc;

}
function mouseoutarrowbackimage(that){
 that.src = arrowbacksrc;
}
function showtaskscreen() {
  var login = document.getElementById('login-container');
  var task = document.getElementById('task-main');
  login.style.display = 'none';
  task.style.display = 'block';
  updatestatus('','');
}
function enableloginbutton(){
  var btn = document.getElementById('btnsignin');
  btn.disabled = false;
  btn.className = '';
}
function showloginscreen() {
  var login = document.getElementById('login-container');
  var task = document.getElementById('task-main');
  //var btn = document.getElementById('btnsignin');

  login.style.display = 'block';
  task.style.display = 'none';
  //btn.disabled = false;
  enableloginbutton();
  document.getElementById('passw').value = '';
}
function isotloginshowing() {
  var login = document.getElementById('login-container');
  return login.style.display == 'block';
}
function onloginkeypress(that, e) {
  if (e.keyCode == 13) {
    signin();
  }
}
             ]]>%></js>.Value
  End Function

  ''' <summary>
  ''' Returns a file URI for an image so that HTML can reference it. The file name acts as a cache
  ''' key: an existing file with that name is reused and never rewritten. Callers therefore need a
  ''' distinct name for each distinct image.
  ''' </summary>
  Public Shared Function EmbedImageToSourcePath(ByVal img As Image, ByVal fileName As String) As String
    Try
      ' For example, a temp folder C:\Temp and the name arrow_back.png yield
      ' C:\Temp\arrow_back.png.
      Dim filePath = Path.Combine(APP_TEMP_PATH, fileName)
      If Not File.Exists(filePath) Then
        ' Image.Save writes into the temp folder, so the folder must already exist; otherwise the
        ' catch below returns an empty string.
        img.Save(filePath)
      End If
      Dim uri As New Uri(filePath, True)
      Return uri.AbsoluteUri
    Catch ex As Exception
      ' Any failure, including a write error or a bad path, yields an empty string, which leaves
      ' the img source empty instead of raising.
      Return ""
    End Try
  End Function

End Class
