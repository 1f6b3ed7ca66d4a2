Partial Class BaseChatForm
End Class
