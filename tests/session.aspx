<%@ Page Language="C#" %>
<%@ Import Namespace="System.Collections.Generic" %>
<%
var active = (List<string>)Application["ActiveUsers"];
var times = (List<string>)Application["LastActiveSessionTime"];
string id = Request["login"];
if (id != null) { Session["UserID"] = id; active.Add(id); times.Add(id + " " + DateTime.Now); }
if (Request["logout"] != null) Session.Abandon();
%><%= string.Join(",", active) %>|<%= string.Join(",", times) %>|<%= Application["ErrorCode"] %>
