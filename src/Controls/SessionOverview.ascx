<%@ Control Language="C#" AutoEventWireup="false" Inherits="norraNix.Controls.SessionOverview" %>
<div class="session-overview" data-movie="<%: MovieIdentifier %>">
    <h1 class="film-title"><%: MovieTitle %></h1>
    <p class="film-rating"><%: ScheduledFilm.Rating.GetTranslation(IsPrimaryLanguage) %></p>
    <p class="session-place"><%: CinemaName %>, <%: ScreenName %></p>
    <p class="session-time"><%: norraNix.visUtilities.GetDate(SessionTime, IsPrimaryLanguage ? "1" : "2", false) %> <%: Formatter.FormatTime(SessionTime) %></p>
</div>
