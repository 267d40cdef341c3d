using System;

namespace BELREDOR.Plugin
{
    public enum PluginType
    {
        CHAT,                       // Chat Object 전송
        CLOSE_CHAT,                 // Close Chat Object 전송
        TYPING_MESSAGE,             // Typing Message 전송
        FILE,                       // 파일 전송
        ADD_USER,                   // 회원 추가
        CHAT_ROOM,                  // 그룹 채팅방
        NONE                        // 없음
    }
}
